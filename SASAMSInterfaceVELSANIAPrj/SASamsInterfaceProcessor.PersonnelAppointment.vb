' Turns rows of personnel data into elements of an outgoing XML file and writes the send status
' back to the database. Values from the current row of ds.Tables(0) are read, mapped to numeric
' code strings, and appended through xmlp to shared node fields (topLayoutNode1, topLayoutNode3,
' headerNode, rootNode, trailerNode), so the order of calls fixes the order of elements in the
' output. CreatePersonnelRootNode must set rootNode before CreateTrailerRecord adds the Trailer
' under it. Subject and leave blocks hang under topLayoutNode0, which must already exist. Methods
' that query the database reuse the shared ds, so what the caller's row index points at depends on
' ds being put back afterwards.
Imports System.Data.OleDb
Imports System.Xml.XPath
Imports System.Security.Cryptography
Imports SASAMSInterfaceHelpers

Partial Public Class SASamsInterfaceProcessor

#Region "Variable Initialisation"

#End Region

#Region "PersonnelRegistrationRegistrationRecord"
    ''' <summary>
    ''' Appends IncomeTaxNumber, NatureAppointmentID, RemunerationID, DurationID and the two
    ''' teaching level elements under topLayoutNode1, in that order; each helper adds its own
    ''' element, so reordering these calls reorders the XML.
    ''' </summary>
    Private Sub CreatePersonnelAppointmentDetails(rowIndex As Integer, personnelName As String, personnelType As String)
        Dim columnValue As Object = GetItemValue(rowIndex, "TaxNo")
        columnValue = CheckIncomeTaxLength(columnValue, personnelName, personnelType)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "IncomeTaxNumber", Nothing, Nothing, columnValue)

        columnValue = GetItemValue(rowIndex, "NatureofApointment")
        CreatePersonnelNatureOfAppointment(columnValue)

        ' Read straight from the row rather than through GetItemValue, so a null arrives as DBNull
        ' and is handled in CreateRemunerationNode.
        columnValue = ds.Tables(0).Rows(rowIndex)("Remuneration")
        CreateRemunerationNode(columnValue)

        ' Read directly for the same reason as Remuneration, so a null time reaches the duration
        ' method's default of full-time.
        columnValue = ds.Tables(0).Rows(rowIndex)("Time")
        CreatePersonnelDurationOfEmployment(columnValue)

        CreateTeachingLevel(rowIndex)
    End Sub
    ''' <summary>
    ''' Unlike the remuneration and duration mappers, the value is not lowercased before matching,
    ''' so only the exact words given map to 1–3; every other value, including an empty one, becomes
    ''' "4".
    ''' </summary>
    Private Sub CreatePersonnelNatureOfAppointment(columnValue As Object)
        Select Case columnValue
            Case "Permanent"
                columnValue = "1"
            Case "Temporary"
                columnValue = "2"
            Case "Substitute"
                columnValue = "3"
            Case Else
                columnValue = "4"
        End Select
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NatureAppointmentID", Nothing, Nothing, columnValue)
    End Sub
    Private Sub CreateRemunerationNode(columnValue As Object)
        ' A missing value is first set to "4", which then falls through to Case Else and stays
        ' "4"; the null check only keeps ToString from running on nothing.
        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            columnValue = "4"
        End If
        ' Matching ignores case but not spacing, e.g. "Paid by SGB" becomes "paid by sgb" and maps
        ' to "2", while "Paid by  SGB" with two spaces maps to "4".
        Select Case columnValue.ToString.ToLower
            Case "paid by state"
                columnValue = "1"
            Case "paid by sgb"
                columnValue = "2"
            Case "paid by r3"
                columnValue = "3"
            Case Else
                columnValue = "4"
        End Select
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "RemunerationID", Nothing, Nothing, columnValue)
    End Sub
    Private Sub CreatePersonnelDurationOfEmployment(columnValue As Object)
        ' Null defaults to "1", which again lands in Case Else, so everything except the exact
        ' text "part-time" (any case) is reported as full-time; "parttime" without the hyphen also
        ' gives "1".
        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            columnValue = "1"
        End If
        Select Case columnValue.ToString.ToLower
            Case "fulltime"
                columnValue = "1"
            Case "part-time"
                columnValue = "2"
            Case Else
                columnValue = "1"
        End Select
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DurationID", Nothing, Nothing, columnValue)
    End Sub
    ''' <summary>
    ''' Fills two slots with the first two levels answered "yes", checked in fixed order
    ''' PreGradeR=1, GradeR=2, Primary=3, Intermediate=4, Secondary=5, LSEN=6; later "yes" answers
    ''' are dropped and empty slots become "7". Example: Primary and Secondary yes gives 3 and 5;
    ''' only GradeR gives 2 and 7; PreGradeR, GradeR and Primary yes gives 1 and 2, losing Primary;
    ''' no yes at all gives 7 and 7.
    ''' </summary>
    Private Sub CreateTeachingLevel(rowIndex As Integer)
        ' Both slots start as "" because each block below treats "" as an unfilled slot; any other
        ' starting value would stop a slot from being filled.
        Dim TeachingLevelID1 As Object = ""
        Dim TeachingLevelID2 As Object = ""
        Dim columnValue As Object

        columnValue = GetItemValue(rowIndex, "PreGradeR")
        Select Case columnValue.ToString.ToLower
            Case "yes"
                If TeachingLevelID1 = "" Then
                    TeachingLevelID1 = "1"
                ElseIf TeachingLevelID2 = "" Then
                    TeachingLevelID2 = "1"
                End If
        End Select

        columnValue = GetItemValue(rowIndex, "GradeR")
        Select Case columnValue.ToString.ToLower
            Case "yes"
                If TeachingLevelID1 = "" Then
                    TeachingLevelID1 = "2"
                ElseIf TeachingLevelID2 = "" Then
                    TeachingLevelID2 = "2"
                End If
        End Select

        columnValue = GetItemValue(rowIndex, "Primary")
        Select Case columnValue.ToString.ToLower
            Case "yes"
                If TeachingLevelID1 = "" Then
                    TeachingLevelID1 = "3"
                ElseIf TeachingLevelID2 = "" Then
                    TeachingLevelID2 = "3"
                End If
        End Select

        columnValue = GetItemValue(rowIndex, "Intermediate")
        Select Case columnValue.ToString.ToLower
            Case "yes"
                If TeachingLevelID1 = "" Then
                    TeachingLevelID1 = "4"
                ElseIf TeachingLevelID2 = "" Then
                    TeachingLevelID2 = "4"
                End If
        End Select

        columnValue = GetItemValue(rowIndex, "Secondary")
        Select Case columnValue.ToString.ToLower
            Case "yes"
                If TeachingLevelID1 = "" Then
                    TeachingLevelID1 = "5"
                ElseIf TeachingLevelID2 = "" Then
                    TeachingLevelID2 = "5"
                End If
        End Select

        columnValue = GetItemValue(rowIndex, "LSEN")
        Select Case columnValue.ToString.ToLower
            Case "yes"
                If TeachingLevelID1 = "" Then
                    TeachingLevelID1 = "6"
                ElseIf TeachingLevelID2 = "" Then
                    TeachingLevelID2 = "6"
                End If
        End Select
        ' Runs only after all six checks so that "7" marks a slot no level claimed.
        If TeachingLevelID1 = "" Then
            TeachingLevelID1 = "7"
        End If
        If TeachingLevelID2 = "" Then
            TeachingLevelID2 = "7"
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TeachingLevelID1", Nothing, Nothing, TeachingLevelID1)
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TeachingLevelID2", Nothing, Nothing, TeachingLevelID2)
    End Sub

#End Region

#Region "PersonnelMaintenanceRecord"
    ''' <summary>
    ''' Writes QualificationID from the QualificationType column and then REQVQualificationID from
    ''' the Qualification column.
    ''' </summary>
    Private Sub CreatePersonnelQualificationNode(rowIndex As Integer)
        Dim columnValue As Object = GetItemValue(rowIndex, "QualificationType")
        CreateQualificationCategoryNode(columnValue)

        columnValue = GetItemValue(rowIndex, "Qualification")
        CreatePersonnelQualificationType(columnValue)
    End Sub
    Private Sub CreateQualificationCategoryNode(columnValue As Object)
        ' Trimmed and lowercased before matching, so " Academic Degree " maps to "2"; any text not
        ' listed, including blank, maps to "98".
        Select Case columnValue.ToString.Trim.ToLower
            Case "professional diploma/certificate"
                columnValue = "1"
            Case "academic degree"
                columnValue = "2"
            Case "professional degree"
                columnValue = "3"
            Case "technical diploma/certificate"
                columnValue = "4"
            Case "professional teaching qualification"
                columnValue = "5"
            Case "post-professional teaching qualification"
                columnValue = "6"
            Case "first academic qualification"
                columnValue = "7"
            Case "post-graduate academic qualification"
                columnValue = "8"
            Case Else
                columnValue = "98"
        End Select

        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "QualificationID", Nothing, Nothing, columnValue)
    End Sub
    Private Sub CreatePersonnelQualificationType(columnValue As Object)
        Dim qualificationSubString As String
        Try
            ' IIf evaluates both branches, so Substring(0, 7) runs even for a blank value, and any
            ' trimmed text shorter than seven characters throws; the Catch below turns those cases
            ' into "98". Example: "REQV 13 (M+3)" gives "reqv 13" and maps to "13", and "Without
            ' REQV" gives "without" and maps to "99".
            qualificationSubString = IIf(String.IsNullOrWhiteSpace(columnValue.ToString), "", columnValue.ToString.Trim.ToLower.Substring(0, 7))

            Select Case qualificationSubString
                Case "reqv 10"
                    columnValue = "10"
                Case "reqv 11"
                    columnValue = "11"
                Case "reqv 12"
                    columnValue = "12"
                Case "reqv 13"
                    columnValue = "13"
                Case "reqv 14"
                    columnValue = "14"
                Case "reqv 15"
                    columnValue = "15"
                Case "reqv 16"
                    columnValue = "16"
                Case "reqv 17"
                    columnValue = "17"
                Case "without"
                    columnValue = "99"
                Case Else
                    columnValue = "98"
            End Select

            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "REQVQualificationID", Nothing, Nothing, columnValue)
        Catch ex As Exception
            ' Writes the same element as the normal path, so REQVQualificationID is still present
            ' with "98" when the value cannot be parsed.
            columnValue = "98"
            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "REQVQualificationID", Nothing, Nothing, columnValue)
        End Try
    End Sub
#End Region

#Region "PersonnelRegistrationandMaintenanceRecords"
    ''' <summary>
    ''' Used only for Personnel Maintenance and Personnel Registration as they have a default 0
    ''' </summary>
    ''' <param name="rowIndex">The row from which to reading the details</param>
    ''' <param name="transactionCategoryId">The category of the transaction</param>
    ''' <remarks>Used only for Personnel Maintenance and Personnel Registration as they have a default 0</remarks>
    Private Sub CreatePersonnelLuritsNumber(rowIndex As Integer, transactionCategoryId As String)
        ' Category "13", the registration file going by CreatePersonnelRootNode, always sends "0";
        ' any other category sends the row's LuritsNumber, with null or zero sent as the string
        ' "0" and any other value passed through as read.
        Dim columnValue As Object
        If Not transactionCategoryId.Equals("13") Then
            columnValue = ds.Tables(0).Rows(rowIndex)("LuritsNumber")
            If columnValue Is Nothing Or columnValue Is DBNull.Value Then
                columnValue = "0"
            ElseIf columnValue = 0 Then
                columnValue = "0"
            End If
        Else
            columnValue = "0"
        End If
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LURITSPersonnelID", Nothing, Nothing, columnValue)
    End Sub
    ''' <summary>
    ''' Marks the row as sent by setting the four TS columns in the in-memory row, then pushes them
    ''' to Educators or StaffMembers through a one-off UpdateCommand; personnelType "E" in any case
    ''' selects the educator table and key, and anything else selects the staff table.
    ''' </summary>
    Private Sub UpdatePersonnelControlDetails(rowIndex As Integer, dateNow As Date, fileName As String)
        Dim personnelType = GetItemValue(rowIndex, "personneltype")
        ds.Tables(0).Rows(rowIndex)("TSSentFileName") = fileName
        ds.Tables(0).Rows(rowIndex)("TSStatusFlag") = "3"
        ds.Tables(0).Rows(rowIndex)("TSDateLastUpdate") = dateNow
        ds.Tables(0).Rows(rowIndex)("TSLastUpdatedBy") = "Personnel Maintenance"

        Dim tableName As String = IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "Educators", "StaffMembers")
        Dim idName As String = IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "EdId", "StaffID")
        da.UpdateCommand = New OleDbCommand("update " & tableName & " set TSSentFileName = @fileName, TSStatusFlag = @TSStatusFlag, TSDateLastUpdate = @TSDateLastUpdate, TSLastUpdatedBy = @TSLastUpdatedBy where " & idName & " = @ID")
        Dim ID As Object = ds.Tables(0).Rows(rowIndex)("PersonnelID")

        da.UpdateCommand.Connection = dbConnection
        ' OleDb binds parameters by position rather than by name, so these Add calls must stay in
        ' the same order as the placeholders in the update text above: file name, status, date,
        ' updated-by, then ID.
        da.UpdateCommand.Parameters.Add("@fileName", OleDbType.VarChar).Value = fileName
        da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = "3"
        da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = dateNow
        da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "Personnel Maintenance"
        da.UpdateCommand.Parameters.Add("@ID", OleDbType.Integer).Value = ID
        ' The adapter runs UpdateCommand for rows the DataSet holds as modified, which includes
        ' the row whose TS columns were set above.
        da.Update(ds)
        ' Parameters are cleared and the command disposed, so each call builds a fresh command
        ' rather than adding to an earlier parameter list.
        da.UpdateCommand.Parameters.Clear()
        da.UpdateCommand.Dispose()
    End Sub

#End Region

#Region "ASC Create Methods"
    ''' <summary>
    ''' Writes both the header Record (type 1) under headerNode and the Trailer Record (type 9)
    ''' under rootNode, so rootNode must already be set by CreatePersonnelRootNode. Category "17" is
    ''' reported in the header as "14", matching the shared PersonnelMaintenance root, while
    ''' getSequenceNumber still receives the original "17".
    ''' </summary>
    Private Sub CreateTrailerRecord(transactionCategoryId As String, rowCounter As Integer)
        Dim fileCreationDate As String = Format(Date.Now, "yyyy-MM-dd")

        topHeaderNode = xmlp.addChildOfChild(headerNode, "Record", "type", "1", Nothing)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "Filename", Nothing, Nothing, fileName)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "ProvinceID", Nothing, Nothing, provinceId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "EmisNumber", Nothing, Nothing, emisNumber)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "StatusID", Nothing, Nothing, schoolStatusId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "TransactionCategoryID", Nothing, Nothing, IIf(transactionCategoryId = "17", "14", transactionCategoryId))
        ' Called before SequenceNumber is written because the element takes the sequenceNumber
        ' field right after this call.
        getSequenceNumber(transactionCategoryId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "SequenceNumber", Nothing, Nothing, sequenceNumber)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "DateCreated", Nothing, Nothing, fileCreationDate)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "CreatedBy", Nothing, Nothing, "SASAMSInterfaceProcessor")

        trailerNode = xmlp.addChildOfChild(rootNode, "Trailer", Nothing, Nothing, Nothing)
        topTrailerNode = xmlp.addChildOfChild(trailerNode, "Record", "type", "9", Nothing)
        nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "FileName", Nothing, Nothing, fileName)

        Select Case transactionCategoryId
            ' Only these categories get a NumberOfRecords element, holding the caller's
            ' rowCounter; for any other category the trailer carries only FileName.
            Case "13", "14", "15", "16", "17", "31", "33"
                Dim numberOfRecords As Object = rowCounter.ToString
                nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "NumberOfRecords", Nothing, Nothing, numberOfRecords)
        End Select

    End Sub
    ''' <summary>
    ''' Chooses the root element and namespace by category; any category not listed leaves rootNode
    ''' as it was.
    ''' </summary>
    Private Sub CreatePersonnelRootNode(transactionCategoryId As String)
        Select Case transactionCategoryId
            Case "13"
                rootNode = xmlp.addChildOfRoot("PersonnelRegistration", "xmlns", "urn:personnelreg-schema", Nothing)
            Case "14", "17"
                rootNode = xmlp.addChildOfRoot("PersonnelMaintenance", "xmlns", "urn:personnelmaint-schema", Nothing)
            Case "15", "16"
                rootNode = xmlp.addChildOfRoot("PersonnelLeaving", "xmlns", "urn:personnelleave-schema", Nothing)
        End Select
    End Sub

#End Region

#Region "Personnel Subjects, Leave and Next of Kin"

#Region "Personnel Maintenance"

    ''' <summary>
    ''' Only educators ("E" in any case) get subject blocks. Each current-year subject row that has
    ''' a LuritsCode becomes its own EducatorSubjectTaught block; rows without one are skipped with
    ''' no element written.
    ''' </summary>
    Private Sub CreateEducatorSubjectsTaught(rowID As String, educatorID As String, personnelType As String)

        Dim ColumnValue As Object
        Dim yearNow As String = Format(Date.Now, "yyyy")
        If personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase) Then
            ' getRows loads its result into ds and GetItemValue(i, ...) below reads from ds, so
            ' the caller's dataset is kept here and put back after the loop, letting the caller's
            ' row index refer to its own rows again.
            dsPrevious = ds
            sql = String.Empty
            sql = " SELECT EducatorSubjectsTaught.SubjectId, EducatorSubjectsTaught.SubjectCode, EducatorSubjectsTaught.Examinable, " &
                " EducatorSubjectsTaught.Teachingyrs,EducatorSubjectsTaught.Trainingyrs, EducatorSubjectsTaught.Grade, EducatorSubjectsTaught.Hours, " &
                " EducatorSubjectsTaught.Minutes, EducatorSubjectsTaught.ConfidenceLevel, Subjects.LuritsCode, EducatorSubjectsTaught.QtyLearners  " &
                " FROM EducatorSubjectsTaught inner join Subjects on EducatorSubjectsTaught.SubjectId=Subjects.Id  where EducatorSubjectsTaught.EducatorId = " _
                & rowID & " and EducatorSubjectsTaught.datayear = '" & yearNow & "'"
            getRows(sql)
            Dim i As Integer = 0
            While i < ds.Tables(0).Rows.Count
                'Stop processing this row if LuritsCode is not available
                ColumnValue = GetItemValue(i, "LuritsCode")
                If ColumnValue Is Nothing Or ColumnValue Is DBNull.Value Then
                    'Skip this row if the value is not in the DB
                Else
                    CreateSubjectTaughtTopNode(educatorID, yearNow)
                    'SubjectID
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SubjectID", Nothing, Nothing, ColumnValue)
                    'TeachingExperience
                    ColumnValue = GetItemValue(i, "Teachingyrs")
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "TeachingExperience", Nothing, Nothing, ColumnValue)
                    'YearsFormalTraining
                    ColumnValue = GetItemValue(i, "Trainingyrs")
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "YearsFormalTraining", Nothing, Nothing, ColumnValue)
                    'ExaminableID
                    ColumnValue = GetItemValue(i, "Examinable")
                    ' Only "E" in any case counts as examinable and gives "1"; every other value,
                    ' including blank, gives "0".
                    ColumnValue = IIf(Not String.Equals(ColumnValue.ToString, "E", StringComparison.CurrentCultureIgnoreCase), "0", "1")
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ExaminableID", Nothing, Nothing, ColumnValue)
                    'NumberOfLearnersTeaching
                    ColumnValue = GetItemValue(i, "QtyLearners")
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "NumberOfLearnersTeaching", Nothing, Nothing, ColumnValue)
                    'TeachingHoursPerWeek
                    ColumnValue = GetItemValue(i, "Hours")
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "TeachingHoursPerWeek", Nothing, Nothing, ColumnValue)
                End If
                i = i + 1
            End While
            ' Must run after the loop so later calls in the caller read personnel rows, not
            ' subject rows.
            ds = dsPrevious
        End If
    End Sub
#End Region


    ''' <summary>
    ''' This is to add leave of absence records to personnel leaving records
    ''' </summary>
    ''' <param name="personnelID">The ID of the personnel for which to add leave records</param>
    ''' <param name="personnelIDNumber">The Lurits Id number of the personnel for which to add leave record</param>
    Private Sub CreatePersonnelLeaveOfAbsence(personnelID As String, personnelType As String, personnelIDNumber As String)


        ' Writes one leave block for each list entry whose PersonnelType matches "Educator" or
        ' "Staff" (from "E" or anything else) ignoring case and whose LinkID equals personnelID;
        ' no match writes nothing.
        Dim yearNow As String = Format(Date.Now, "yyyy")
        Dim actualPersonnelType As Object = IIf(personnelType.Equals("E", StringComparison.InvariantCultureIgnoreCase), "Educator", "Staff")
        For Each item In PersonnelLeaveOfAbsenceList
            If String.Equals(item.PersonnelType, actualPersonnelType, StringComparison.CurrentCultureIgnoreCase) And item.LinkID = personnelID Then
                CreatePersonnelLeaveTopNode(personnelIDNumber, yearNow, item)
            End If
        Next
    End Sub
    ''' <summary>
    ''' topLayoutNode3 is first the EducatorSubjectTaught container and is then reassigned to its
    ''' inner Record, so the fields added here and by the caller land inside the Record, not beside
    ''' it.
    ''' </summary>
    Private Sub CreateSubjectTaughtTopNode(educatorID As String, yearNow As String)
        topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "EducatorSubjectTaught", Nothing, Nothing, Nothing)

        topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "3", Nothing)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "PersonnelIDNumber", Nothing, Nothing, educatorID)
        ' Called right after the PersonnelIDNumber element is added, with that element's name;
        ' which node it changes is decided inside xmlp.
        xmlp.encryptXML("PersonnelIDNumber", "lurits")
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)
    End Sub
    ''' <summary>
    ''' Same container-then-Record layout as the subject block, with the leave dates, days, type and
    ''' comments copied from the list item and the leave type mapped through GetLeaveTypeID.
    ''' </summary>
    Private Sub CreatePersonnelLeaveTopNode(personnelIDNumber As String, yearNow As String, leaveDetails As PersonnelLeaveOfAbsence)
        topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "PersonnelLeaveOfAbsence", Nothing, Nothing, Nothing)

        topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "3", Nothing)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "PersonnelIDNumber", Nothing, Nothing, personnelIDNumber)
        xmlp.encryptXML("PersonnelIDNumber", "lurits")
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Year", Nothing, Nothing, yearNow)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "PersonnelLeaveStartDate", Nothing, Nothing, leaveDetails.StartDate)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "PersonnelLeaveEndDate", Nothing, Nothing, leaveDetails.EndDate)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "PersonnelLeaveDays", Nothing, Nothing, leaveDetails.LeaveDays)

        Dim personnelLeaveTypeID As Object = GetLeaveTypeID(leaveDetails.LeaveType)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "PersonnelLeaveTypeID", Nothing, Nothing, personnelLeaveTypeID)
        nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "PersonnelLeaveComments", Nothing, Nothing, leaveDetails.LeaveComments)
    End Sub

    'Subject Taught
    'The Subject ID number or API code allocated by the Department of Education to each of the subjects that are listed below would 
    'need to be given as a numerical value i.e. without the character “L” in front. This is in accordance with the numbers that the 
    'National Department of Education published to Provinces on the 29 January 2013 and additional codes published subsequently to 
    '28 March 2013

    'Subjects
    Private Sub CreateSubjectCodeNode(subjectID As String)
        ' Looks up the subject's LuritsCode; a missing row or null code both write an empty
        ' SubjectID. ds is not put back, so after this call it holds this query's result.
        sql = "select LuritsCode from Subjects where Id = " & subjectID
        getRows(sql)
        Dim columnValue As Object
        ' Only the first returned row is used.
        Dim i As Object = 0
        If i < ds.Tables(0).Rows.Count Then
            columnValue = ds.Tables(0).Rows(i)("LuritsCode")
            If columnValue Is Nothing Or columnValue Is DBNull.Value Then
                columnValue = ""
            End If
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SubjectID", Nothing, Nothing, columnValue)
        Else
            nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "SubjectID", Nothing, Nothing, "")
        End If
    End Sub
    ''' <summary>
    ''' Both kin names pass through the length check with a label before being written; the
    ''' emergency number is written as read, with no check.
    ''' </summary>
    Private Sub CreateNextOfKinDetails(rowIndex As Integer, educatorID As String, yearNow As String, personnelType As String)
        Dim columnValue As Object
        columnValue = GetItemValue(rowIndex, "KinFName")
        'Check if First Name is not too Long
        columnValue = CheckPersonnelFirstNameOrSurnameLength(columnValue, personnelType, "Next of Kin First Name")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NextOfKinName", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "KinSName")
        'Check if Surname is not too Long
        columnValue = CheckPersonnelFirstNameOrSurnameLength(columnValue, personnelType, "Next of Kin First SurnameName")
        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NextOfKinSurname", Nothing, Nothing, columnValue)
        columnValue = GetItemValue(rowIndex, "EmergencyNumber")

        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NextOfKinEmergencyNumber", Nothing, Nothing, columnValue)
    End Sub
#End Region

End Class
