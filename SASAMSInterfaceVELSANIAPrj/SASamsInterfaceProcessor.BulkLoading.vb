' Loads school records from the database into in-memory lists kept on the partial class, one
' loader per kind of record. Each loader follows the same pattern: it returns early if its list
' already has entries, saves the shared ds field in dsPrevious, and puts its query in the shared
' sql field. It then calls getRows, reads ds.Tables(0) row by row through GetItemValue, and
' appends one record object per row, restoring ds in Finally. Date columns become invariant
' yyyyMMdd strings, or empty strings when the column is null. The parent and SBA-mark loaders let
' exceptions reach the caller, while the others discard them; the two governance loaders have no
' early-return guard.
Imports System.Xml.Serialization
Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Builds one ParentDetails per Parent_Child link rather than per parent, so a parent linked to
    ''' two learners yields two entries that differ in LearnerID. The inner join leaves out parents
    ''' with no linked learner.
    ''' </summary>
    Private Sub GetParentsInbulk()
        Dim objParent As New ParentDetails
        Dim parent As ParentDetails

        ' A non-empty list counts as already loaded, so repeated calls cost nothing; a query that
        ' returned no rows leaves the list empty, and the next call queries again.
        If (GeneralParentDetailsList.Count > 0) Then Return

        ' ds is shared class state that this method overwrites with its own query result, so the
        ' caller's dataset is kept here and put back in Finally, even when the query or the
        ' mapping throws.
        dsPrevious = ds
        ' Any exception reaches the caller.
        Try

            ' ChildId comes from Parent_Child and becomes LearnerID; every other column comes from
            ' Parent_Info.
            sql = "select pc.ChildId, p.fname, p.Title,p.SName,p.Initials,p.Gender,p.Race,p.Homelanguage,p.IDNumber,p.RelShip,p.Tel3Code,p.Tel3, "
            sql = sql & "p.Tel1Code, p.Tel1, p.Tel2Code, p.Tel2, p.maritalstatus, p.StreetAddress1, p.StreetAddress2, p.StreetAddress3, "
            sql = sql & " p.StreetCode, p.PostalAddress1, p.PostalAddress2, p.PostalAddress3, p.PostalCode, p.Email, p.ParentID"
            sql = sql & " from Parent_Info as p inner join Parent_Child as pc on p.ParentID = pc.ParentID "



            getRows(sql)

            ' Row indexes passed to GetItemValue refer to ds.Tables(0), which at this point holds
            ' this method's query result.
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                ' A fresh instance is needed for each row because the list stores references;
                ' reusing one object would leave every entry showing the last row's values.
                parent = New ParentDetails

                parent.Title = GetItemValue(i, "Title")
                parent.ParentName = GetItemValue(i, "fname")
                parent.ParentSurname = GetItemValue(i, "sname")
                parent.Initials = GetItemValue(i, "Initials")
                parent.Gender = GetItemValue(i, "gender")
                parent.HomeLanguage = GetItemValue(i, "Homelanguage")
                parent.Race = GetItemValue(i, "race")
                parent.ParentIDNumber = GetItemValue(i, "IDNumber")
                parent.RelationShip = GetItemValue(i, "RelShip")
                parent.ThirdTelephoneCode = GetItemValue(i, "Tel3Code")
                parent.ThirdTelephoneNumber = GetItemValue(i, "Tel3")
                parent.FirstTelephoneCode = GetItemValue(i, "Tel1Code")
                parent.FirstTelephoneNumber = GetItemValue(i, "Tel1")
                parent.SecondTelephoneCode = GetItemValue(i, "Tel2Code")
                parent.SecondTelephoneNumber = GetItemValue(i, "Tel2")
                parent.MaritalStatus = GetItemValue(i, "maritalstatus")
                parent.StreetAddressLineOne = GetItemValue(i, "StreetAddress1")
                parent.StreetAddressLineTwo = GetItemValue(i, "StreetAddress2")
                parent.StreetAddressLineThree = GetItemValue(i, "StreetAddress3")
                parent.StreetCode = GetItemValue(i, "StreetCode")
                parent.PostalAddressOne = GetItemValue(i, "PostalAddress1")
                parent.PostalAddressTwo = GetItemValue(i, "PostalAddress2")
                parent.PostalAddressThree = GetItemValue(i, "PostalAddress3")
                parent.PostalCode = GetItemValue(i, "PostalCode")
                parent.EmailAddress = GetItemValue(i, "email")
                parent.ParentID = GetItemValue(i, "ParentID")
                parent.LearnerID = GetItemValue(i, "ChildId")
                objParent = parent
                GeneralParentDetailsList.Add(objParent)
            Next

        Finally
            ' Runs on both success and failure, so callers that rely on ds see their own dataset
            ' again after this method.
            ds = dsPrevious
        End Try
    End Sub

    ''' <summary>
    ''' Loads only movement rows with a non-empty Reason, newest DateLeft first, so
    ''' LearnerMovementList keeps that order. From each row, only the accession number, reason,
    ''' DateLeft and GradeLeft are passed to the record.
    ''' </summary>
    Private Sub GetLearnerMovementInBulk()
        Dim objLearnerMovement As New LearnerMovement
        Dim alteredDate As Nullable(Of DateTime)
        Dim alteredDateString As String
        ' Same guard as the parent loader: once the list holds entries, the query is not run
        ' again.
        If (LearnerMovementList.Count > 0) Then Return

        dsPrevious = ds
        ' The Catch below discards errors. Rows added before a failure stay in the list, and
        ' because the list is then non-empty, later calls stop at the guard.
        Try


            sql = " SELECT AccessionNo,DateArrived, DateLeft, Reason, GradeLeft, GradeEntered FROM LearnerMovement WHERE Reason<>'' order by DateLeft DESC ;"


            getRows(sql)

            Dim i As Integer = 0
            While i < ds.Tables(0).Rows.Count

                ' Both Nothing and DBNull are treated as a missing date and produce an empty
                ' string, so Convert.ToDateTime only ever sees a real value.
                If Not (ds.Tables(0).Rows(i)("DateLeft") Is Nothing Or ds.Tables(0).Rows(i)("DateLeft") Is DBNull.Value) Then
                    alteredDate = Convert.ToDateTime(ds.Tables(0).Rows(i)("DateLeft"))
                    ' The invariant culture keeps the text independent of the machine's culture
                    ' settings; a date of the fifth of March becomes the four year digits followed
                    ' by 0305.
                    alteredDateString = alteredDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateString = String.Empty
                End If
                objLearnerMovement = New LearnerMovement(GetItemValue(i, "AccessionNo"), GetItemValue(i, "Reason"),
                                            alteredDateString, GetItemValue(i, "GradeLeft"))


                LearnerMovementList.Add(objLearnerMovement)
                i = i + 1
            End While


        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try
    End Sub

    ''' <summary>
    ''' Loads report marks for one data year, joined to Subjects for the subject's LuritsCode and to
    ''' ReportCycles for the cycle number. The inner joins drop marks whose subject or report cycle
    ''' has no matching row.
    ''' </summary>
    Private Sub GetSchoolSBAMarksInBulk()
        ' currentYear is the four-digit calendar year as text and is used whenever the
        ' previous-year rule does not apply.
        Dim currentYear As String = Format(DateTime.Now, "yyyy")
        Dim objLearnerSBAMarks As New LearnerSBAMarks
        Dim datayear As String = String.Empty
        If (SBAMarksList.Count > 0) Then Return

        dsPrevious = ds
        ' There is no Catch here, so a failed query or mapping reaches the caller; Finally still
        ' restores ds first.
        Try

            Dim monthCheck As Integer
            ' Integer.Parse throws to the caller when MonthCheck is missing or not a whole number.
            monthCheck = Integer.Parse(System.Configuration.ConfigurationManager.AppSettings.Get("MonthCheck"))

            ' Example: with LoadForPreviousYear set to true and MonthCheck set to 3, a run in
            ' month 2 loads the previous year's marks and a run in month 3 or later loads the
            ' current year's. A missing LoadForPreviousYear setting compares unequal to "true", so
            ' the current year is used.
            If String.Equals(System.Configuration.ConfigurationManager.AppSettings.Get("LoadForPreviousYear"), "true", StringComparison.CurrentCultureIgnoreCase) And DateTime.Now.Month < monthCheck Then
                ' The integer year minus one is converted implicitly to String when it is assigned
                ' to datayear.
                datayear = (DateTime.Now.Year - 1)
            Else
                datayear = currentYear
            End If

            ' datayear is always a year produced by the code above, so concatenating it into the
            ' quoted literal matches the Datayear column compared as text.
            sql = " " &
                  "SELECT rm.LearnerID,s.LuritsCode, rm.Mark, rm.Symbol, rm.ExamMark, rm.CASS, c.CycleNo" &
                  " FROM ReportCycles AS c " &
                  " INNER JOIN (ReportMarks AS rm INNER JOIN Subjects AS s ON rm.SubjectID = s.Id) ON c.CycleId = rm.ReportId " &
                  " WHERE rm.Datayear = '" & datayear & "'"

            getRows(sql)

            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                ' Arguments are positional and must follow the LearnerSBAMarks constructor order:
                ' learner, subject code, symbol, mark, exam mark, CASS, cycle number.
                objLearnerSBAMarks = New LearnerSBAMarks(GetItemValue(i, "LearnerID"), GetItemValue(i, "LuritsCode"), GetItemValue(i, "Symbol"), GetItemValue(i, "Mark"), GetItemValue(i, "ExamMark"), GetItemValue(i, "CASS"), GetItemValue(i, "CycleNo"))
                SBAMarksList.Add(objLearnerSBAMarks)
            Next
        Finally
            ds = dsPrevious
        End Try

    End Sub

    ''' <summary>
    ''' Builds one learner-to-subject pair per LearnerSubjects row, identifying the subject by its
    ''' LuritsCode; links to subject ids missing from Subjects are dropped by the inner join.
    ''' </summary>
    Private Sub GetSchoolSubjectsInBulk()
        Dim objLearnerSubject As New LearnerSubjects


        If (LearnerSubjectList.Count > 0) Then Return


        dsPrevious = ds
        ' Errors are discarded by the Catch below, so a failed query leaves whatever rows were
        ' already added.
        Try

            sql = "select s.LuritsCode, ls.LearnerID from LearnerSubjects ls inner join Subjects s on ls.SubjectId = s.id "

            getRows(sql)

            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1

                objLearnerSubject = New LearnerSubjects(GetItemValue(i, "LearnerID"), GetItemValue(i, "LuritsCode"))

                LearnerSubjectList.Add(objLearnerSubject)
            Next

        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try
    End Sub

    ''' <summary>
    ''' Loads the previous calendar year's term-4 promotion outcomes, keeping only decisions whose
    ''' ReportCode is p or np. Unlike the marks loader, this method ignores MonthCheck and always
    ''' uses the current year minus one.
    ''' </summary>
    Private Sub GetSchoolLearnerProgressionInBulk()
        Dim objProgression As New LearnerProgression


        If (LearnerProgressionList.Count > 0) Then Return


        dsPrevious = ds
        Try


            ' Both LearnerPromotion.DataYear and LearnerProgression.AcademicYear must equal the
            ' previous year. Because LearnerProgression is joined on learner only, a learner with
            ' several matching promotion rows produces several entries.
            sql = " SELECT LearnerProgression.*,LearnerPromotion.ReportComment,LearnerPromotion.Comment, PromotionDescriptions.ReportCode, learnerProgression.AcademicYear " &
              " FROM (((LearnerPromotion INNER JOIN ReportCycles ON LearnerPromotion.ReportId = ReportCycles.CycleId) " &
              " INNER JOIN PromotionDescriptions ON LearnerPromotion.PromotionDecision = PromotionDescriptions.PromotionId) " &
              " INNER JOIN LearnerProgression ON LearnerPromotion.LearnerId = LearnerProgression.LearnerID) " &
              "WHERE ReportCycles.Term=4 AND LearnerPromotion.DataYear='" & (DateTime.Now.Year - 1).ToString() & "' AND PromotionDescriptions.ReportCode In ('p','np') AND  LearnerProgression.AcademicYear='" & (DateTime.Now.Year - 1).ToString() & "';"


            getRows(sql)

            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                ' ProgressionStatus and AccessionNo come from LearnerProgression.*, and Comment
                ' comes from LearnerPromotion.
                objProgression = New LearnerProgression(GetItemValue(i, "LearnerID"), GetItemValue(i, "AcademicYear"), GetItemValue(i, "ProgressionStatus"),
                                                       GetItemValue(i, "AccessionNo"), GetItemValue(i, "Comment"))


                LearnerProgressionList.Add(objProgression)
            Next

        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try
    End Sub

    ''' <summary>
    ''' Loads staff leave whose Year column equals the current calendar year, taken from the system
    ''' clock, with start and end dates turned into yyyyMMdd strings.
    ''' </summary>
    Private Sub GetPersonnelLeaveOfAbsenceInBulk()
        Dim currentYear As String = Format(DateTime.Now, "yyyy")

        Dim objLeave As New PersonnelLeaveOfAbsence
        Dim alteredDate As Nullable(Of DateTime)
        Dim alteredDateString As String
        Dim alteredDateStart As Nullable(Of DateTime)
        Dim alteredDateStringStart As String

        If (PersonnelLeaveOfAbsenceList.Count > 0) Then Return

        dsPrevious = ds
        Try

            ' Type and Year are aliased to LeaveType and LeaveYear, and the object initializer
            ' below reads them by those aliases.
            sql = "SELECT Staffleave.LinkId, Staffleave.DateStart, Staffleave.DateEnd, Staffleave.Type as LeaveType, " &
                  "Staffleave.Days, Staffleave.Comment, Staffleave.PersonnelCategory, Staffleave.Year as LeaveYear " &
                  "FROM Staffleave WHERE Staffleave.Year= '" & currentYear & "'"


            getRows(sql)
            Dim i As Integer = 0
            While i < ds.Tables(0).Rows.Count

                ' Start and end dates are checked separately, so a row with only one of them set
                ' still produces a record with the other left as an empty string.
                If Not (ds.Tables(0).Rows(i)("DateStart") Is Nothing Or ds.Tables(0).Rows(i)("DateStart") Is DBNull.Value) Then
                    alteredDateStart = Convert.ToDateTime(ds.Tables(0).Rows(i)("DateStart"))
                    alteredDateStringStart = alteredDateStart.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateStringStart = String.Empty
                End If

                If Not (ds.Tables(0).Rows(i)("DateEnd") Is Nothing Or ds.Tables(0).Rows(i)("DateEnd") Is DBNull.Value) Then
                    alteredDate = Convert.ToDateTime(ds.Tables(0).Rows(i)("DateEnd"))
                    alteredDateString = alteredDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateString = String.Empty
                End If
                ' Properties are set by name, so the order here does not need to match any
                ' constructor.
                objLeave = New PersonnelLeaveOfAbsence With {
                                .EndDate = alteredDateString,
                                .StartDate = alteredDateStringStart,
                                .LeaveComments = GetItemValue(i, "Comment"),
                                .LeaveDays = GetItemValue(i, "Days"),
                                .LeaveType = GetItemValue(i, "LeaveType"),
                                .LeaveYear = GetItemValue(i, "LeaveYear"),
                                .LinkID = GetItemValue(i, "LinkId"),
                                .PersonnelType = GetItemValue(i, "PersonnelCategory")
                            }

                PersonnelLeaveOfAbsenceList.Add(objLeave)
                i = i + 1
            End While

        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try
    End Sub

    ''' <summary>
    ''' Disciplinary records for the data year chosen by the same MonthCheck and LoadForPreviousYear
    ''' rule as GetSchoolSBAMarksInBulk.
    ''' </summary>
    Private Sub GetSchoolDisciplinaryInBulk()
        ' Here an invalid MonthCheck value is swallowed by the empty Catch instead of reaching the
        ' caller, leaving DisciplinaryList empty.
        Dim currentYear As String = Format(DateTime.Now, "yyyy")

        Dim objDisc As New DisciplinaryRecords
        Dim alteredDate As Nullable(Of DateTime)
        Dim alteredDateString As String
        Dim datayear As String = String.Empty

        Dim ExpulsionAlteredDate As Nullable(Of DateTime)
        Dim ExpulsionAlteredDateString As String


        If (DisciplinaryList.Count > 0) Then Return

        dsPrevious = ds
        Try

            Dim monthCheck As Integer
            monthCheck = Integer.Parse(System.Configuration.ConfigurationManager.AppSettings.Get("MonthCheck"))

            If String.Equals(System.Configuration.ConfigurationManager.AppSettings.Get("LoadForPreviousYear"), "true", StringComparison.CurrentCultureIgnoreCase) And DateTime.Now.Month < monthCheck Then
                datayear = DateTime.Now.Year - 1
            Else
                datayear = currentYear
            End If

            ' Comment and Option are aliased to Comments and DisciplinaryOption, and the mapping
            ' below reads those alias names.
            sql = "select LearnerID, LevelMisconduct,Demerit,MisconductCode,ActionLevel,Comment as Comments,ActionCode,DisciplinedBy,AuthorisedBy,Agency, " &
                  " Suspension,Date,Option as DisciplinaryOption,ExpulsionDate " &
                  " from DisciplinaryRecords where dataYear = '" & datayear & "'"

            getRows(sql)

            Dim i As Integer = 0
            While i < ds.Tables(0).Rows.Count

                ' ExpulsionDate and Date are converted independently; each becomes an empty string
                ' when null.
                If Not (ds.Tables(0).Rows(i)("ExpulsionDate") Is Nothing Or ds.Tables(0).Rows(i)("ExpulsionDate") Is DBNull.Value) Then
                    ExpulsionAlteredDate = Convert.ToDateTime(ds.Tables(0).Rows(i)("ExpulsionDate"))
                    ExpulsionAlteredDateString = ExpulsionAlteredDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    ExpulsionAlteredDateString = String.Empty
                End If

                If Not (ds.Tables(0).Rows(i)("Date") Is Nothing Or ds.Tables(0).Rows(i)("Date") Is DBNull.Value) Then
                    alteredDate = Convert.ToDateTime(ds.Tables(0).Rows(i)("Date"))
                    alteredDateString = alteredDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateString = String.Empty
                End If
                ' Positional arguments: the expulsion date string comes before the incident date
                ' string, matching the DisciplinaryRecords constructor order.
                objDisc = New DisciplinaryRecords(GetItemValue(i, "LearnerID"), GetItemValue(i, "LevelMisconduct"), GetItemValue(i, "Demerit"),
                                                  GetItemValue(i, "ActionCode"), GetItemValue(i, "DisciplinedBy"), GetItemValue(i, "AuthorisedBy"),
                                                  GetItemValue(i, "Agency"), GetItemValue(i, "Suspension"), GetItemValue(i, "MisconductCode"), ExpulsionAlteredDateString, alteredDateString,
                                                  GetItemValue(i, "DisciplinaryOption"), GetItemValue(i, "Comments"))
                DisciplinaryList.Add(objDisc)
                i = i + 1
            End While

        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try
    End Sub

    ''' <summary>
    ''' Builds one record per absence, attaching a reason when AbsentReason has a row for the same
    ''' learner, week and date.
    ''' </summary>
    Private Sub GetSchoolAbsenteeismInBulk()

        Dim objAbsent As New LearnerAbsenteeism
        Dim alteredDate As Nullable(Of DateTime)
        Dim alteredDateString As String

        If (AbsenteeismList.Count > 0) Then Return

        dsPrevious = ds
        Try

            ' The left outer join keeps absences that have no reason row; for those, the Reason
            ' column is null and goes through GetItemValue.
            sql = "select a.LearnerID, a.DateAbsent, r.Reason from Absentees a LEFT OUTER JOIN AbsentReason r  ON a.LearnerID=r.LearnerID "
            sql = sql & " and a.WeekId = r.WeekId and a.DateAbsent = r.DateAbsent"


            getRows(sql)

            Dim i As Integer = 0
            While i < ds.Tables(0).Rows.Count

                ' A null DateAbsent still yields a record, with an empty date string.
                If Not (ds.Tables(0).Rows(i)("DateAbsent") Is Nothing Or ds.Tables(0).Rows(i)("DateAbsent") Is DBNull.Value) Then
                    alteredDate = Convert.ToDateTime(ds.Tables(0).Rows(i)("DateAbsent"))
                    alteredDateString = alteredDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateString = String.Empty
                End If
                objAbsent = New LearnerAbsenteeism(GetItemValue(i, "LearnerID"), alteredDateString, GetItemValue(i, "Reason"))
                AbsenteeismList.Add(objAbsent)
                i = i + 1
            End While


        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try

    End Sub

    ''' <summary>
    ''' Copies every MultipleDisabilities row as a learner and disability id pair, one entry per
    ''' row, so a learner with three disabilities gets three entries.
    ''' </summary>
    Private Sub GetSchoolLearnerBarriersInBulk()
        Dim objBarrier As New LearnerBarriersToLearning
        Dim LearnerBarriers As LearnerBarriersToLearning
        If (LearnerBarriersList.Count > 0) Then Return
        dsPrevious = ds
        Try

            sql = "SELECT * from MultipleDisabilities;"

            getRows(sql)
            For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                LearnerBarriers = New LearnerBarriersToLearning

                LearnerBarriers.LearnerID = GetItemValue(i, "Learnerid")
                LearnerBarriers.DisabilityID = GetItemValue(i, "DisabilityID")
                objBarrier = LearnerBarriers
                LearnerBarriersList.Add(objBarrier)

            Next


        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try
    End Sub

    ''' <summary>
    ''' Loads Mortality rows for one category. Because MortalityList is shared and guarded, only the
    ''' first category requested is loaded; a later call with another category returns at the guard.
    ''' </summary>
    Private Sub GetSchoolMortalityInBulk(category As String)
        Dim objMortality As New Mortality
        Dim alteredDateFrom As Nullable(Of DateTime)
        Dim alteredDateStringFrom As String

        Dim alteredDate As Nullable(Of DateTime)
        Dim alteredDateString As String


        If (MortalityList.Count > 0) Then Return
        dsPrevious = ds
        Try


            ' Doubling single quotes keeps a quote inside category from ending the SQL literal;
            ' for example, a'b becomes 'a''b'.
            sql = "select * from Mortality where Category = '" & Replace(category, "'", "''") & "'"
            getRows(sql)

            Dim i As Integer = 0
            While i < ds.Tables(0).Rows.Count

                ' PregLeaveFrom and PregLeaveTo become the from and to date strings passed to the
                ' Mortality constructor.
                If Not (ds.Tables(0).Rows(i)("PregLeaveFrom") Is Nothing Or ds.Tables(0).Rows(i)("PregLeaveFrom") Is DBNull.Value) Then
                    alteredDateFrom = Convert.ToDateTime(ds.Tables(0).Rows(i)("PregLeaveFrom"))
                    alteredDateStringFrom = alteredDateFrom.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateStringFrom = String.Empty
                End If

                If Not (ds.Tables(0).Rows(i)("PregLeaveTo") Is Nothing Or ds.Tables(0).Rows(i)("PregLeaveTo") Is DBNull.Value) Then
                    alteredDate = Convert.ToDateTime(ds.Tables(0).Rows(i)("PregLeaveTo"))
                    alteredDateString = alteredDate.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateString = String.Empty
                End If

                objMortality = New Mortality(GetItemValue(i, "Individualid"), GetItemValue(i, "Mortality"), GetItemValue(i, "Category"),
                                           alteredDateStringFrom, alteredDateString, GetItemValue(i, "Incident"), GetItemValue(i, "LinkID"))


                MortalityList.Add(objMortality)
                i = i + 1
            End While

        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try
    End Sub

    ''' <summary>
    ''' Loads school governing body member details using the query that GetSGBSqlScript places in
    ''' sql. There is no list guard, so each call appends the full result again to
    ''' SGBMemberDetailList.
    ''' </summary>
    Private Sub GetBulkSGBInformation()
        Dim objSgbMember As New SGBMemberDetails

        dsPrevious = ds

        Try
            ' Must run before getRows, since getRows receives whatever sql holds at that moment.
            GetSGBSqlScript()

            getRows(sql)
            Dim i As Integer

            Dim alteredDateTermEnd As Nullable(Of DateTime)
            ' The date strings are declared as Object and hold either a yyyyMMdd string or
            ' String.Empty before being passed to the constructor.
            Dim alteredDateStringTermEnd As Object
            Dim alteredDateElected As Nullable(Of DateTime)
            Dim alteredDateStringElected As Object
            Dim alteredDateResigned As Nullable(Of DateTime)
            Dim alteredDateStringResigned As Object
            For i = 0 To ds.Tables(0).Rows.Count - 1

                If Not (ds.Tables(0).Rows(i)("TermEnds") Is Nothing Or ds.Tables(0).Rows(i)("TermEnds") Is DBNull.Value) Then
                    alteredDateTermEnd = Convert.ToDateTime(ds.Tables(0).Rows(i)("TermEnds"))
                    alteredDateStringTermEnd = alteredDateTermEnd.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateStringTermEnd = String.Empty
                End If

                If Not (ds.Tables(0).Rows(i)("DateElected") Is Nothing Or ds.Tables(0).Rows(i)("DateElected") Is DBNull.Value) Then
                    alteredDateElected = Convert.ToDateTime(ds.Tables(0).Rows(i)("DateElected"))
                    alteredDateStringElected = alteredDateElected.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateStringElected = String.Empty
                End If

                If Not (ds.Tables(0).Rows(i)("DateResigned") Is Nothing Or ds.Tables(0).Rows(i)("DateResigned") Is DBNull.Value) Then
                    alteredDateResigned = Convert.ToDateTime(ds.Tables(0).Rows(i)("DateResigned"))
                    alteredDateStringResigned = alteredDateResigned.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateStringResigned = String.Empty
                End If

                ' The constructor takes its arguments by position, so any change to the
                ' SGBMemberDetails parameter list must be mirrored here.
                objSgbMember = New SGBMemberDetails(
                                    GetItemValue(i, "Fname"),
                                    GetItemValue(i, "Initials"),
                                    GetItemValue(i, "Title"),
                                    GetItemValue(i, "Race"),
                                    GetItemValue(i, "Race"),
                                    GetItemValue(i, "LangHome"),
                                    GetItemValue(i, "Lang2nd"),
                                    GetItemValue(i, "TelCode"),
                                    GetItemValue(i, "TelNumber"),
                                    GetItemValue(i, "CellPhone"),
                                    GetItemValue(i, "FaxCode"),
                                    GetItemValue(i, "FaxNumber"),
                                    GetItemValue(i, "Email"),
                                    GetItemValue(i, "pAddress1"),
                                    GetItemValue(i, "pAddress2"),
                                    GetItemValue(i, "pAddress3"),
                                    GetItemValue(i, "pAddressCode"),
                                    GetItemValue(i, "GovType"),
                                    GetItemValue(i, "Status"),
                                    GetItemValue(i, "Capacity"),
                                    alteredDateStringElected,
                                    GetItemValue(i, "TypeOfmember"),
                                    GetItemValue(i, "LinkID"),
                                    GetItemValue(i, "Sname"),
                                    alteredDateStringTermEnd,
                                    GetItemValue(i, "EdLevel"),
                                    alteredDateStringResigned)

                SGBMemberDetailList.Add(objSgbMember)

            Next
        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try

    End Sub

    ''' <summary>
    ''' Loads active governance memberships (Status 'A') with elected, term-end and resigned dates
    ''' as yyyyMMdd strings. Like the SGB loader it has no guard, so calling it twice doubles
    ''' SchoolGovernanceMembershipList.
    ''' </summary>
    Private Sub GetBulkSchoolGovernanceMembership()
        Dim objGovernance As New SchoolGovernanceMemberDetails

        dsPrevious = ds

        Try
            sql = "select * from GovMemberShips where GovMemberShips.Status = 'A'"

            getRows(sql)
            Dim i As Integer

            Dim alteredDateTermEnd As Nullable(Of DateTime)
            Dim alteredDateStringTermEnd As Object
            Dim alteredDateElected As Nullable(Of DateTime)
            Dim alteredDateStringElected As Object
            Dim alteredDateResigned As Nullable(Of DateTime)
            Dim alteredDateStringResigned As Object
            For i = 0 To ds.Tables(0).Rows.Count - 1

                ' Each of the three dates is checked on its own; null values become empty strings
                ' rather than stopping the row.
                If Not (ds.Tables(0).Rows(i)("TermEnds") Is Nothing Or ds.Tables(0).Rows(i)("TermEnds") Is DBNull.Value) Then
                    alteredDateTermEnd = Convert.ToDateTime(ds.Tables(0).Rows(i)("TermEnds"))
                    alteredDateStringTermEnd = alteredDateTermEnd.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateStringTermEnd = String.Empty
                End If

                If Not (ds.Tables(0).Rows(i)("DateElected") Is Nothing Or ds.Tables(0).Rows(i)("DateElected") Is DBNull.Value) Then
                    alteredDateElected = Convert.ToDateTime(ds.Tables(0).Rows(i)("DateElected"))
                    alteredDateStringElected = alteredDateElected.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateStringElected = String.Empty
                End If

                If Not (ds.Tables(0).Rows(i)("DateResigned") Is Nothing Or ds.Tables(0).Rows(i)("DateResigned") Is DBNull.Value) Then
                    alteredDateResigned = Convert.ToDateTime(ds.Tables(0).Rows(i)("DateResigned"))
                    alteredDateStringResigned = alteredDateResigned.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    alteredDateStringResigned = String.Empty
                End If

                ' The elected date is passed before the term-end date, matching the
                ' SchoolGovernanceMemberDetails constructor positions.
                objGovernance = New SchoolGovernanceMemberDetails(
                                    GetItemValue(i, "ID"),
                                    GetItemValue(i, "GovType"),
                                    GetItemValue(i, "MemberID"),
                                    GetItemValue(i, "Status"),
                                    GetItemValue(i, "Capacity"),
                                    alteredDateStringElected,
                                    alteredDateStringTermEnd,
                                    GetItemValue(i, "EdLevel"),
                                    alteredDateStringResigned)



                SchoolGovernanceMembershipList.Add(objGovernance)

            Next
        Catch ex As Exception
        Finally
            ds = dsPrevious
        End Try

    End Sub

End Class
