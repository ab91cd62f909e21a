' Builds the first parts of one interface export for a transaction category. GetLearnerInfo
' chooses the learner rows to send by writing a query into the shared sql field and passing it to
' getRows. BuildFileName and CheckIfProcessShouldRunAgain produce the file name and its minute
' stamp. CreateTopLayoutNode and CreateEMISAndLearnerNumbersInCorrectSequence lay out the start of
' each XML record through the shared topLayoutNode0, topLayoutNode1 and nextLayoutNode1 fields, so
' the layout method must run before the numbers method. Category ids arrive as text and are
' matched as exact strings.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Microsoft.Win32

Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Chooses one of three query shapes by category. Categories 9 and 11 read Learner_Info on its
    ''' own. Category 4 in recovery mode blanks LuritsNumber and keeps only learners with no
    ''' DateLeft. Every other id joins houses and classes. All shapes keep only TSStatusFlag 2 or 3,
    ''' and the finished text goes to getRows instead of being returned.
    ''' </summary>
    Private Sub GetLearnerInfo(ByVal transactionCategoryId As String)

        If transactionCategoryId = "11" Or transactionCategoryId = "9" Then
            ' The three blank columns give these rows the same column names as the joined queries
            ' below, Type, ClassName and SportGroup included.
            sql = "SELECT l.id,l.Class, l.TheDate, l.LuritsNumber, l.SName, l.FName, l.SecondName, l.ThirdName, l.Citizenship, l.IDNo, l.NameDiacritics,l.BirthDate, l.Race, l.Gender, l.DeceasedParent,l.PreviousSchool,l.SchoolAddress1,l.SchoolAddress2,l.SchoolAddress3,l.SchoolCode,l.Grade, l.PreviousPlacementofSchool, l.PreviousSchoolProvince, l.Address1, l.Address2, l.Address3, l.CountryResidence, l.FirstProvince, l.Boarder, l.SGRegister, l.SGReceive, l.PSNP, l.LSENDisabilities, l.HomeLanguage,  l.ReasonForNoIDNo, l.NameDiacritics, l.OtherHomeLanguage, l.InstructionLanguage, l.OtherTeachingLanguage, l.PreferredLanguage, l.TSSentFileName, l.TSStatusFlag, l.TSDateLastUpdate, l.TSLastUpdatedBy, l.AddressCode, l.BoarderNumber, l.BoarderHostel, l.Grant9No,  l.Grant5No,l.Grant5Reg, l.Grant4No, l.GrantCReg, l.Grant4Reg, l.Grant9Reg, l.Transport, l.GradeYears, l.ForeignID, l.Grant9Receive, l.Grant5Receive, l.Grant4Receive, l.GrantCReceive, l.GrantCNo, l.OtherPreferredLanguage, l.AccessionNo, l.LSENStatus, l.OtherLanguage, '' as Type, '' as ClassName,l.PrevSName, '' AS SportGroup,l.Tel1Code,l.Tel1,l.Tel2Code,l.Tel2,l.Tel3Code,l.Tel3,l.email" _
                & " FROM  Learner_Info AS l "
            sql = sql & " where (l.TSStatusFlag = 2 or l.TSStatusFlag = 3) "
            ' Val turns the id into a number and CStr turns it back into text, so the condition
            ' compares TSTransactionCategory with a bare number, not quoted text.
            sql = sql & " and l.TSTransactionCategory = " & CStr(Val(transactionCategoryId))
            If transactionCategoryId = "11" Then
                ' Category 11 keeps active learners whose DateLeft text starts with the current
                ' year. Mid takes the first four characters, and the database supplies the year
                ' from Date().
                sql = sql & " and l.Status = 'A' and Mid(DateLeft,1,4)=CStr(year(Date()))"
            Else
                ' Category 9 keeps active learners in two cases. The first is a learner who
                ' graduated in December of the previous year: the first seven characters of
                ' DateLeft must equal year minus one followed by '/12'. The second is a learner
                ' who left for any other reason during the current year. Both cases depend on
                ' DateLeft text starting with a four-digit year, a slash and a two-digit month.
                sql = sql & " and (l.Status = 'A' and ((reason='Graduated' and Mid(DateLeft,1,7)=CStr(year(Date())-1) & '/12' ) or (reason<>'Graduated' and Mid(DateLeft,1,4)=Format(Date(),'yyyy'))))"
            End If
        Else
            ' Both joins are LEFT joins, so a learner with no matching house or class still
            ' appears, with SportGroup, Type and ClassName null.
            sql = "SELECT l.id, l.Class, l.TheDate, l.LuritsNumber, l.SName, l.FName, l.SecondName, l.ThirdName, l.Citizenship, l.IDNo, l.NameDiacritics,l.BirthDate, l.Race, l.Gender, l.DeceasedParent,l.PreviousSchool,l.SchoolAddress1,l.SchoolAddress2,l.SchoolAddress3,l.SchoolCode,l.Grade, l.PreviousPlacementofSchool, l.PreviousSchoolProvince, l.Address1, l.Address2, l.Address3, l.CountryResidence, l.FirstProvince, l.Boarder, l.SGRegister, l.SGReceive, l.PSNP, l.LSENDisabilities, l.HomeLanguage,  l.ReasonForNoIDNo, l.NameDiacritics, l.OtherHomeLanguage, l.InstructionLanguage, l.OtherTeachingLanguage, l.PreferredLanguage, l.TSSentFileName, l.TSStatusFlag, l.TSDateLastUpdate, l.TSLastUpdatedBy, l.AddressCode, l.BoarderNumber, l.BoarderHostel, l.Grant9No,  l.Grant5No,l.Grant5Reg, l.Grant4No, l.GrantCReg, l.Grant4Reg, l.Grant9Reg, l.Transport, l.GradeYears, l.ForeignID, l.Grant9Receive, l.Grant5Receive, l.Grant4Receive, l.GrantCReceive, l.GrantCNo, l.OtherPreferredLanguage, l.AccessionNo, l.LSENStatus, l.OtherLanguage, c.Type, c.ClassName,l.PrevSName,ex.HseName AS SportGroup, l.Tel1Code,l.Tel1,l.Tel2Code,l.Tel2,l.Tel3Code,l.Tel3,l.email FROM  (Learner_Info AS l LEFT JOIN ExtraMuralsHouses AS ex ON l.HseID = ex.HseID) LEFT JOIN Classes AS c ON l.Class = c.ClassId "
            If schoolDatabaseRecoveryMode1 And transactionCategoryId = "4" Then
                ' LuritsNumber goes out as an empty string here. This matches the empty
                ' LearnerNumber that CreateEMISAndLearnerNumbersInCorrectSequence writes for
                ' category 4.
                sql = "SELECT l.id, l.Class, l.TheDate, '' AS LuritsNumber, l.SName, l.FName, l.SecondName, l.ThirdName, l.Citizenship, l.IDNo, l.NameDiacritics, l.BirthDate, l.Race, l.Gender, l.DeceasedParent, l.PreviousSchool,l.SchoolAddress1,l.SchoolAddress2,l.SchoolAddress3,l.SchoolCode,l.Grade, l.PreviousPlacementofSchool, l.PreviousSchoolProvince, l.Address1, l.Address2, l.Address3, l.CountryResidence, l.FirstProvince, l.Boarder, l.SGRegister, l.SGReceive, l.PSNP, l.LSENDisabilities, l.HomeLanguage,  l.ReasonForNoIDNo, l.NameDiacritics, l.OtherHomeLanguage, l.InstructionLanguage, l.OtherTeachingLanguage, l.PreferredLanguage, l.TSSentFileName, l.TSStatusFlag, l.TSDateLastUpdate, l.TSLastUpdatedBy, l.AddressCode, l.BoarderNumber, l.BoarderHostel, l.Grant9No,  l.Grant5No,l.Grant5Reg, l.Grant4No, l.GrantCReg, l.Grant4Reg, l.Grant9Reg, l.Transport, l.GradeYears, l.ForeignID, l.Grant9Receive, l.Grant5Receive, l.Grant4Receive, l.GrantCReceive, l.GrantCNo, l.OtherPreferredLanguage, l.AccessionNo, l.LSENStatus, l.OtherLanguage, c.Type, c.ClassName,l.PrevSName,ex.HseName AS SportGroup,l.Tel1Code,l.Tel1,l.Tel2Code,l.Tel2,l.Tel3Code,l.Tel3,l.email FROM  (Learner_Info AS l LEFT JOIN ExtraMuralsHouses AS ex ON l.HseID = ex.HseID) LEFT JOIN Classes AS c ON l.Class = c.ClassId "
                ' In this mode only learners who have not left are sent: those whose DateLeft is
                ' null or empty, and only rows of category 4 itself.
                sql = sql & " where (TSStatusFlag = 2 or TSStatusFlag = 3)  and TSTransactionCategory = " & CStr(Val(transactionCategoryId)) & " and (DateLeft is null or DateLeft = '')"
            Else
                ' Apart from category 8, this filter does not use transactionCategoryId, so 5, 7, 10
                ' and 12 each return rows from all four categories. Category 4 outside recovery mode
                ' gets the same filter; category 8 gets only its own rows.
                sql = sql & " where (TSStatusFlag = 2 or TSStatusFlag = 3)  and TSTransactionCategory  in (" & IIf(transactionCategoryId = "8", "8", "5,7,10,12") & ") "
            End If
            ' Categories 4, 5, 7, 10 and 12 require Status 'C', and category 4 gets this in
            ' recovery mode too. Category 8 gets no status condition.
            If transactionCategoryId = "4" Or transactionCategoryId = "5" Or transactionCategoryId = "7" Or transactionCategoryId = "10" Or transactionCategoryId = "12" Then
                sql = sql & " and l.Status = 'C'"
            End If
        End If

        getRows(sql)

    End Sub

    ''' <summary>
    ''' Older form of the learner query that also returns learner-representative governance columns.
    ''' Classes is an INNER join, so learners with no matching class are dropped. GovMembers is
    ''' narrowed to 'Learner Representative' before it is joined, then linked to GovMemberShips on
    ''' MemberID, so a learner with several memberships appears once per membership.
    ''' </summary>
    Private Sub GetLearnerInfo_Old(ByVal transactionCategoryId As String)
        sql = "SELECT l.id, l.Class, l.TheDate, l.LuritsNumber, l.SName, l.FName, l.SecondName, l.ThirdName, l.Citizenship, l.IDNo, l.NameDiacritics,l.BirthDate, l.Race, l.Gender, l.DeceasedParent, l.Grade, l.PreviousPlacementofSchool, l.PreviousSchoolProvince, l.Address1, l.Address2, l.Address3, l.CountryResidence, l.FirstProvince, l.Boarder, l.SGRegister, l.SGReceive, l.PSNP, l.LSENDisabilities, l.HomeLanguage,  l.ReasonForNoIDNo, l.NameDiacritics, l.OtherHomeLanguage, l.InstructionLanguage, l.OtherTeachingLanguage, l.PreferredLanguage, l.TSSentFileName, l.TSStatusFlag, l.TSDateLastUpdate, l.TSLastUpdatedBy, l.AddressCode, l.BoarderNumber, l.BoarderHostel, l.Grant9No,  l.Grant5No, l.Grant4No, l.GrantCReg, l.Grant4Reg, l.Grant9Reg, l.Transport, l.GradeYears, l.ForeignID, l.Grant9Receive, l.Grant5Receive, l.Grant4Receive, l.GrantCReceive, l.GrantCNo, l.OtherPreferredLanguage, l.AccessionNo, l.LSENStatus, l.OtherLanguage, c.Type, c.ClassName,m.TypeOfmember, gm.GovType, gm.Status as SGBStatus, gm.Capacity, gm.DateElected, gm.EdLevel, gm.TermEnds FROM ((Learner_Info AS l " _
        & " INNER JOIN Classes AS c ON l.Class = c.ClassId) LEFT JOIN (SELECT LinkID, MemberID,TypeOfmember FROM GovMembers " _
        & " WHERE TypeOfmember = 'Learner Representative') " _
        & " AS m ON l.ID = m.LinkID) " _
        & " LEFT JOIN GovMemberShips AS gm ON m.MemberID = gm.MemberID"

        If schoolDatabaseRecoveryMode1 And transactionCategoryId = "4" Then
            sql = "SELECT l.id, l.Class, l.TheDate, '' AS LuritsNumber, l.SName, l.FName, l.SecondName, l.ThirdName, l.Citizenship, l.IDNo, l.NameDiacritics, l.BirthDate, l.Race, l.Gender, l.DeceasedParent, l.Grade, l.PreviousPlacementofSchool, l.PreviousSchoolProvince, l.Address1, l.Address2, l.Address3, l.CountryResidence, l.FirstProvince, l.Boarder, l.SGRegister, l.SGReceive, l.PSNP, l.LSENDisabilities, l.HomeLanguage,  l.ReasonForNoIDNo, l.NameDiacritics, l.OtherHomeLanguage, l.InstructionLanguage, l.OtherTeachingLanguage, l.PreferredLanguage, l.TSSentFileName, l.TSStatusFlag, l.TSDateLastUpdate, l.TSLastUpdatedBy, l.AddressCode, l.BoarderNumber, l.BoarderHostel, l.Grant9No,  l.Grant5No, l.Grant4No, l.GrantCReg, l.Grant4Reg, l.Grant9Reg, l.Transport, l.GradeYears, l.ForeignID, l.Grant9Receive, l.Grant5Receive, l.Grant4Receive, l.GrantCReceive, l.GrantCNo, l.OtherPreferredLanguage, l.AccessionNo, l.LSENStatus, l.OtherLanguage, c.Type, c.ClassName,m.TypeOfmember, gm.GovType, gm.Status as SGBStatus, gm.Capacity, gm.DateElected, gm.EdLevel,gm.TermEnds  FROM ((Learner_Info AS l " _
            & " INNER JOIN Classes AS c ON l.Class = c.ClassId) LEFT JOIN (SELECT LinkID, MemberID,TypeOfmember FROM GovMembers " _
            & " WHERE TypeOfmember = 'Learner Representative') " _
            & " AS m ON l.ID = m.LinkID) " _
            & " LEFT JOIN GovMemberShips AS gm ON m.MemberID = gm.MemberID"
            ' As in GetLearnerInfo, recovery mode resends only category 4 learners whose DateLeft
            ' is null or empty.
            sql = sql & " where (TSStatusFlag = 2 or TSStatusFlag = 3)  and TSTransactionCategory = " & CStr(Val(transactionCategoryId)) & " and (DateLeft is null or DateLeft = '')"
        ElseIf transactionCategoryId = "9" Or transactionCategoryId = "11" Then
            sql = sql & " where (TSStatusFlag = 2 or TSStatusFlag = 3)  and TSTransactionCategory = " & CStr(Val(transactionCategoryId))

        Else
            ' Any id other than recovery-mode 4, 9 and 11 takes the fixed list 5, 7, 10, 12 and
            ' also needs a LuritsNumber longer than seven characters.
            sql = sql & " where (TSStatusFlag = 2 or TSStatusFlag = 3)  and TSTransactionCategory  in (5,7,10,12) and LEN(LuritsNumber)>7 "
        End If
        ' Every branch above already ends with a WHERE clause, so each case appends with AND. Ids
        ' not listed here, such as 8, get no status condition.
        Select Case transactionCategoryId
            Case "4", "5", "7", "10", "12"
                sql = sql & " and l.Status = 'C'"
            Case "11"
                sql = sql & " and l.Status = 'A' and Mid(DateLeft,1,4)=CStr(year(Date()))"
            Case "9"
                sql = sql & " and (l.Status = 'A' and ((reason='Graduated' and Mid(DateLeft,1,7)=CStr(year(Date())-1) & '/12' ) or (reason<>'Graduated' and Mid(DateLeft,1,4)=Format(Date(),'yyyy'))))"

        End Select
        getRows(sql)

    End Sub

    ''' <summary>
    ''' The name is SASAMSInterface_, then the emisNumber field, then _Tx, the category and the
    ''' stamp, which is expected in the yyyyMMdd_HHmm form that CheckIfProcessShouldRunAgain
    ''' produces. Listed ids are written as they are, except that 17 is written as 14. Every other
    ''' id gets a leading zero, so "4" gives _Tx04 and "10" gives _Tx10.
    ''' </summary>
    Private Function BuildFileName(ByVal transactionCategoryId As String, ByVal dateTimeCreated As String) As String

        Select Case transactionCategoryId
            Case "10", "11", "12"
                Return "SASAMSInterface_" & emisNumber & "_Tx" & transactionCategoryId & "_" & dateTimeCreated & ".xml"
            Case "13", "14", "15", "16", "17", "31", "32", "33", "34", "35"
                Return "SASAMSInterface_" & emisNumber & "_Tx" & IIf(transactionCategoryId = "17", "14", transactionCategoryId) & "_" & dateTimeCreated & ".xml"
            Case Else
                Return "SASAMSInterface_" & emisNumber & "_Tx0" & transactionCategoryId & "_" & dateTimeCreated & ".xml"
        End Select

    End Function

    ''' <summary>
    ''' Creates the LearnerInformation node under rootNode and the Record node that later fields
    ''' hang from. For biographical categories 4, 5, 7, 8, 10 and 12, Record sits inside a
    ''' LearnerBiographical node and starts with ProvinceID from the provinceId field. For 9 and 11,
    ''' Record sits directly under LearnerInformation. Any other id adds nothing and leaves the node
    ''' fields as they were.
    ''' </summary>
    Private Sub CreateTopLayoutNode(ByVal transactionCategoryId As String)
        Select Case transactionCategoryId
            Case "4", "5", "7", "8", "9", "10", "11", "12"
                topLayoutNode0 = xmlp.addChildOfChild(rootNode, "LearnerInformation", Nothing, Nothing, Nothing)
        End Select
        Select Case transactionCategoryId
            Case "4", "5", "7", "8", "10", "12"
                topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "LearnerBiographical", Nothing, Nothing, Nothing)
        End Select
        Select Case transactionCategoryId
            Case "4", "5", "7", "8", "10", "12"
                ' topLayoutNode1 is overwritten with the new Record, so it stops pointing at
                ' LearnerBiographical and later appends land inside the Record.
                topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Record", "type", "2", Nothing)
            Case "9", "11"
                ' Categories 9 and 11 have no biographical wrapper, so their Record hangs directly
                ' from the LearnerInformation node created above.
                topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "Record", "type", "2", Nothing)
        End Select

        Select Case transactionCategoryId
            Case "4", "5", "7", "8", "10", "12"
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ProvinceID", Nothing, Nothing, provinceId)
        End Select
    End Sub

    ''' <summary>
    ''' Appends the learner and EMIS numbers to the Record held in topLayoutNode1, so
    ''' CreateTopLayoutNode must already have run for the same id. Categories 9 and 11 put
    ''' EmisNumber first and the others put LearnerNumber first. Category 4 writes an empty
    ''' LearnerNumber instead of luritsNumber, and other ids add nothing.
    ''' </summary>
    Private Sub CreateEMISAndLearnerNumbersInCorrectSequence(ByVal transactionCategoryId As String, ByVal luritsNumber As String)

        Select Case transactionCategoryId
            Case "4"
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerNumber", Nothing, Nothing, "")
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
            Case "5", "7", "8", "10", "12"
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerNumber", Nothing, Nothing, luritsNumber)
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
            Case "9", "11"
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LearnerNumber", Nothing, Nothing, luritsNumber)
        End Select
    End Sub

    ''' <summary>
    ''' Sets dateTimeCreated, passed by reference, to the yyyyMMdd_HHmm stamp for the next file
    ''' name, and records in setSequenceDate the moment that stamp stands for. The bumping path is
    ''' taken only when runAgainDate is set.
    ''' </summary>
    Private Sub CheckIfProcessShouldRunAgain(ByRef dateTimeCreated As String)
        If runAgainDate Then
            ' Only hours and minutes are compared, so the date is ignored. Say the last stamp is
            ' 10:01 and the clock reads 10:00: now plus one is not past it, so the stamp moves to
            ' 10:02. Otherwise the name takes now plus one, one minute past a first run in this
            ' minute. The stamp keeps the minute of the last name, so each rerun gets a later one.
            If Format(DateTime.Now.AddMinutes(1), "HHmm") <= Format(setSequenceDate, "HHmm") Then
                'there can only be one submission each minute
                setSequenceDate = setSequenceDate.AddMinutes(1)
                dateTimeCreated = Format(setSequenceDate, "yyyyMMdd_HHmm")
            Else
                setSequenceDate = DateTime.Now.AddMinutes(1)
                dateTimeCreated = Format(setSequenceDate, "yyyyMMdd_HHmm")
            End If
            ' Clearing the flag sends the next call down the plain path unless runAgainDate is set
            ' again.
            runAgainDate = False
        Else
            ' setSequenceDate holds this run's moment, so a rerun in the same minute compares
            ' against it and moves one minute past it.
            setSequenceDate = DateTime.Now
            dateTimeCreated = getDate("yyyyMMdd_HHmm")
        End If
    End Sub

End Class
