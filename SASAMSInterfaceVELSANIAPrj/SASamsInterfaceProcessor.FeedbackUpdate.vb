Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Path
Imports System.Xml
Partial Public Class SASamsInterfaceProcessor
    Private Sub updateFeedbackRecordStatus(ByVal foundFile As String)
        ' One timestamp is taken per call, so every row updated from this file gets the same
        ' TSDateLastUpdate.
        Dim current_date_time_obj As DateTime = DateTime.Now
        Dim transaction_category As String
        ' A missing category node returns Nothing and sends the file to errors. The value is
        ' trimmed before the Select, so " 5 " dispatches as "5".
        transaction_category = xmlp.getAnyNodeValue("//TransactionCategoryID")
        ' Row index shared by all three scan loops below. It is reset to 0 before each scan.
        Dim i As Short
        Dim feed_back_status_id As String
        Dim school_reason_code As String
        If transaction_category Is Nothing Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
            Exit Sub
        End If
        Dim transaction_category_id As String = transaction_category.Trim
        ' Categories are compared as strings, so "03" matches no case and goes to the errors
        ' folder through Case Else.
        Select Case transaction_category_id
            Case "3"
                Dim school_record_nodes As XmlNodeList
                Dim feedback_record_element As XmlElement
                Dim emis_number As String
                ' An empty problemHeaderType means normal feedback: type 3 and 4 records carry
                ' their own StatusID and ReasonCodeID. Any other value means the header was
                ' rejected: only type 2 records are read, with status 4 and a reason code derived
                ' from the header problem.
                If problemHeaderType.Equals("") Then
                    school_record_nodes = xmlp.getAnyNodeSet("//Record[@type=""3"" or @type=""4""]")
                Else
                    school_record_nodes = xmlp.getAnyNodeSet("//Record[@type=""2""]")
                End If
                If school_record_nodes Is Nothing Then
                    My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                    Exit Sub
                End If
                ' Both branches run the same query, so schoolStatusId and environment do not
                ' change which rows are loaded.
                If (schoolStatusId = "7" Or schoolStatusId = "8") And environment = "s" Then
                    sql = "select * from General_Info where TSStatusFlag <> 0"
                Else
                    sql = "select * from General_Info where TSStatusFlag <> 0"
                End If
                ' The scan below reads ds.Tables(0) right after this call. Only rows with a
                ' nonzero TSStatusFlag are candidates for update.
                getRows(sql)
                ' An empty result rejects the whole file, even if its XML is well formed.
                If ds.Tables(0).Rows.Count <= 0 Then
                    My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                    Exit Sub
                End If
                ' Each row is written to the database as soon as it matches. A record rejected
                ' later in the file therefore leaves the earlier records' updates in place, while
                ' the file itself goes to errors.
                For Each feedback_record_element In school_record_nodes
                    emis_number = xmlp.getAnyNodeValueInNodeSet("./EmisNumber", feedback_record_element)
                    If emis_number Is Nothing Then
                        My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                        Exit Sub
                    End If
                    If problemHeaderType.Equals("") Then
                        feed_back_status_id = xmlp.getAnyNodeValueInNodeSet("./StatusID", feedback_record_element)
                        If feed_back_status_id Is Nothing Then
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                            Exit Sub
                        End If
                        ' A StatusID node that is present but empty is rejected the same way as a
                        ' missing one.
                        If feed_back_status_id = "" Then
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                            Exit Sub
                        End If
                    Else
                        ' Assigning the Integer 4 to this String gives "4", which the later string
                        ' comparisons and the Integer parameter both accept.
                        feed_back_status_id = 4
                    End If
                    If problemHeaderType.Equals("") Then
                        ' When ReasonCodeID is missing, the empty first branch leaves the reason
                        ' as Nothing. When it is present but empty, it becomes "0".
                        school_reason_code = xmlp.getAnyNodeValueInNodeSet("./ReasonCodeID ", feedback_record_element)
                        If school_reason_code Is Nothing Then
                        ElseIf school_reason_code = "" Then
                            school_reason_code = "0"
                        End If
                    Else
                        ' Header problems map to reason codes 7 to 10. For codes 7 and 9 the
                        ' sequence is also reset, using emisNumber rather than this record's
                        ' emis_number.
                        If problemHeaderType.Equals("NoEMISNumber") Then
                            resetSequenceNumber(emisNumber, transaction_category_id, 0)
                            school_reason_code = "7"
                        ElseIf problemHeaderType.Equals("UnexpectedSequenceNumber") Then
                            school_reason_code = "8"
                        ElseIf problemHeaderType.Equals("InvalidSchoolStatus") Then
                            resetSequenceNumber(emisNumber, transaction_category_id, 0)
                            school_reason_code = "9"
                        Else 'UnrecognisedHeaderError
                            school_reason_code = "10"
                        End If
                        ' Under a problem header the file goes to errors while the first record is
                        ' handled. This check stops later records from moving it again. Because
                        ' the file is gone, the final move to updated at the end of the method
                        ' does not happen.
                        If (My.Computer.FileSystem.FileExists(foundFile)) Then
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                        End If
                    End If
                    i = 0

                    Do While i < ds.Tables(0).Rows.Count

                        ' Every row whose EmisCode matches is updated, not only the first, because
                        ' i still advances after an update.
                        If Not ds.Tables(0).Rows(i)("EmisCode") = emis_number Then
                            i = i + 1
                        ElseIf Not problemHeaderType.Equals("") AndAlso Not ds.Tables(0).Rows(i)("TSStatusFlag") <> "0" Then
                            i = i + 1
                        Else
                            ' Setting the columns marks row i as modified, and da.Update only
                            ' writes modified rows.
                            ds.Tables(0).Rows(i)("TSStatusFlag") = feed_back_status_id
                            ds.Tables(0).Rows(i)("TSReasonCode") = school_reason_code
                            ds.Tables(0).Rows(i)("TSDateLastUpdate") = current_date_time_obj
                            ds.Tables(0).Rows(i)("TSLastUpdatedBy") = "School maintenance feedback program"
                            ' OleDb binds parameters by position, not by name. The Add calls below
                            ' must follow the placeholder order in this text: status, reason,
                            ' date, user, SchoolID.
                            da.UpdateCommand = New OleDbCommand("update General_Info set TSStatusFlag = @TSStatusFlag, TSReasonCode = @TSReasonCode, TSDateLastUpdate = @TSDateLastUpdate, TSLastUpdatedBy = @TSLastUpdatedBy where SchoolID = @SchoolID")
                            da.UpdateCommand.Connection = dbConnection
                            da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = feed_back_status_id
                            da.UpdateCommand.Parameters.Add("@TSReasonCode", OleDbType.Integer).Value = school_reason_code
                            da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = current_date_time_obj
                            da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "School maintenance feedback program"
                            ' SchoolID comes from the matched row, so only that row is targeted by
                            ' the update.
                            da.UpdateCommand.Parameters.Add("@SchoolID", OleDbType.Integer).Value = ds.Tables(0).Rows(i)("SchoolID")
                            da.Update(ds)
                            ' The parameters are cleared and the command is disposed, so the next
                            ' matched row gets a new command built from its own values.
                            Call da.UpdateCommand.Parameters.Clear()
                            da.UpdateCommand.Dispose()
                            i = i + 1
                        End If
                    Loop
                Next
            ' Category 31 changes nothing, so the file falls through to the final move into the
            ' updated folder.
            Case "31"
            Case "4", "5", "7", "8", "9", "10", "11", "12"
                Dim learner_record_nodes As XmlNodeList
                Dim accession_number As String
                Dim feedback_record_element As XmlElement
                Dim luritsNumber As String
                Dim learner_range As Integer
                ' The XPath is built up in steps. Categories 4, 5, 7 and 12 look under
                ' LearnerBiographical and the rest look at any Record. For example, category 5
                ' without a problem header gives //LearnerBiographical/Record[@type="3" or
                ' @type="4"].
                Dim learnerRecordXPath As String = "//"
                Dim luritsFnd As Boolean = False
                Dim luritsInterfaceErrorCat As Boolean = False
                Select Case transaction_category_id
                    Case "4", "5", "7", "12" 'learners
                        learnerRecordXPath &= "LearnerBiographical/"
                End Select
                learnerRecordXPath &= "Record"
                If problemHeaderType.Equals("") Then
                    learner_record_nodes = xmlp.getAnyNodeSet(learnerRecordXPath & "[@type=""3"" or @type=""4""]")
                Else
                    learner_record_nodes = xmlp.getAnyNodeSet(learnerRecordXPath & "[@type=""2""]")
                End If
                If learner_record_nodes Is Nothing Then
                    My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                    Exit Sub
                End If
                ' Learner_Info is loaded once for all records in the file. Changes made to ds by
                ' earlier records stay visible to later scans.
                sql = "select * from Learner_Info where TSStatusFlag <> 0"
                getRows(sql)
                If ds.Tables(0).Rows.Count <= 0 Then
                    My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                    Exit Sub
                End If
                Dim luritsStatus As String = ""
                For Each feedback_record_element In learner_record_nodes
                    learner_range = learner_range + 1
                    ' These flags are reset per record. luritsFnd marks a row that lacked a
                    ' LuritsNumber and was matched by AccessionNo. luritsInterfaceErrorCat is set
                    ' when a row is reached at the ProcessNextLearnerFeedbackRecord label.
                    ' luritsStatus starts at R.
                    luritsFnd = False
                    luritsInterfaceErrorCat = False
                    luritsStatus = "R"
                    luritsNumber = xmlp.getAnyNodeValueInNodeSet("./LearnerNumber", feedback_record_element)
                    If luritsNumber Is Nothing Then
                        My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                        Exit Sub
                    End If
                    ' An empty LearnerNumber is allowed only for category 4, which matches by
                    ' AccessionNo. For example, category 5 with "" is skipped, while category 4
                    ' with "" goes on. A LearnerNumber of "0" is always skipped without any update
                    ' or log entry.
                    If (luritsNumber.Equals("") And (Not transaction_category_id = "4")) Or luritsNumber.Equals("0") Then
                        GoTo NextFeedbackRecord
                    End If
                    ' AccessionNo is required for categories 4, 5, 7 and 12. For 8 to 11 it may be
                    ' Nothing and is then used only in the log text.
                    accession_number = xmlp.getAnyNodeValueInNodeSet("./AccessionNo", feedback_record_element)
                    Select Case transaction_category_id
                        Case "4", "5", "7", "12"
                            If accession_number Is Nothing Then
                                My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                                Exit Sub
                            End If
                    End Select
                    If problemHeaderType.Equals("") Then
                        feed_back_status_id = xmlp.getAnyNodeValueInNodeSet("./StatusID", feedback_record_element)
                        If feed_back_status_id Is Nothing Then
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                            Exit Sub
                        End If
                        If feed_back_status_id = "" Then
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                            Exit Sub
                        End If
                    Else
                        feed_back_status_id = 4
                    End If

                    If problemHeaderType.Equals("") Then
                        school_reason_code = xmlp.getAnyNodeValueInNodeSet("./ReasonCodeID ", feedback_record_element)
                        If school_reason_code Is Nothing Then
                        ElseIf school_reason_code = "" Then
                            school_reason_code = "0"
                        End If
                    Else
                        If problemHeaderType.Equals("NoEMISNumber") Then
                            resetSequenceNumber(emisNumber, transaction_category_id, 0)
                            school_reason_code = "7"
                        ElseIf problemHeaderType.Equals("UnexpectedSequenceNumber") Then
                            school_reason_code = "8"
                        ElseIf problemHeaderType.Equals("InvalidSchoolStatus") Then
                            resetSequenceNumber(emisNumber, transaction_category_id, 0)
                            school_reason_code = "9"
                        Else 'UnrecognisedHeaderError
                            school_reason_code = "10"
                        End If
                        If (My.Computer.FileSystem.FileExists(foundFile)) Then
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                        End If
                    End If
                    i = 0

                    Do While i < ds.Tables(0).Rows.Count
                        ' Category 4 matches only on AccessionNo. A match jumps straight to the
                        ' label and skips the LuritsNumber comparison below.
                        If transaction_category_id = "4" Then
                            If Not ds.Tables(0).Rows(i)("AccessionNo") = accession_number Then
                                i = i + 1
                                Continue Do
                            Else
                                GoTo ProcessNextLearnerFeedbackRecord
                            End If
                        Else
                            ' Rows with no LuritsNumber can only be matched through AccessionNo,
                            ' and only for categories 5, 7 and 12.
                            If IsDBNull(ds.Tables(0).Rows(i)("LuritsNumber")) Or (ds.Tables(0).Rows(i)("LuritsNumber") Is Nothing) Then


                                Select Case transaction_category_id
                                    Case "5", "7", "12"
                                        'LuritsNumber not present on Learner_Info
                                        'Match the FenreVio learner with the SAMS learner based
                                        'on the AccessionNumber key element
                                        If ds.Tables(0).Rows(i)("AccessionNo") = accession_number Then
                                            luritsFnd = True
                                            ' The row adopts the feedback LearnerNumber in ds.
                                            ' Integer.Parse throws if that number is not numeric.
                                            ' The value reaches the database only through the
                                            ' LuritsNumber clause added when luritsFnd is True.
                                            ds.Tables(0).Rows(i)("LuritsNumber") = Integer.Parse(luritsNumber)
                                        Else
                                            i = i + 1
                                            Continue Do
                                        End If
                                    ' Categories 8 to 11 cannot match a row that has no
                                    ' LuritsNumber.
                                    Case Else
                                        i = i + 1
                                        Continue Do
                                End Select
                            End If
                        End If


                        ' A row filled in just above now holds the same number, so it passes this
                        ' comparison and reaches the label.
                        If Not ds.Tables(0).Rows(i)("LuritsNumber") = luritsNumber Then

                            i = i + 1
                            Continue Do
                        End If
ProcessNextLearnerFeedbackRecord:
                        ' luritsInterfaceErrorCat is simply the opposite of luritsFnd for the row
                        ' that reached the label.
                        If Not (luritsFnd = True) Then
                            luritsInterfaceErrorCat = True
                        Else
                            luritsInterfaceErrorCat = False
                        End If
                        ' Under a problem header, a row whose flag is "0" is passed over, and the
                        ' scan continues with the next row.
                        If Not problemHeaderType.Equals("") AndAlso Not ds.Tables(0).Rows(i)("TSStatusFlag") <> "0" Then
                            i = i + 1
                        Else
                            ' Learner link delete: category 4 with status 5, or status 4 with
                            ' reason code 4 or 5. The row takes the feedback LearnerNumber (null when
                            ' it is empty) and moves to transaction category 7. It gets LURITSStatus P for status 4
                            ' and R for status 5.
                            If transaction_category_id = "4" And ((feed_back_status_id = "5") Or
                                           ((feed_back_status_id = "4") And
                                               ((school_reason_code = "4") Or (school_reason_code = "5")))) Then 'Learner Link Delete

                                ' An empty LearnerNumber, possible only for category 4, stores a
                                ' database null. Otherwise the number is parsed.
                                ds.Tables(0).Rows(i)("LuritsNumber") = If(luritsNumber = "", DBNull.Value, Integer.Parse(luritsNumber))
                                ds.Tables(0).Rows(i)("TSTransactionCategory") = 7
                                ds.Tables(0).Rows(i)("TSStatusFlag") = feed_back_status_id
                                ds.Tables(0).Rows(i)("TSReasonCode") = school_reason_code

                                If feed_back_status_id = "4" Then
                                    luritsStatus = "P"
                                Else
                                    luritsStatus = "R"
                                End If

                                ds.Tables(0).Rows(i)("LURITSStatus") = luritsStatus
                                ds.Tables(0).Rows(i)("TSDateLastUpdate") = current_date_time_obj
                                ds.Tables(0).Rows(i)("TSLastUpdatedBy") = "Learner feedback program"

                                ' The placeholder order is LuritsNumber, status, reason, date,
                                ' user, LURITSStatus, category, ID. The Add calls below follow the
                                ' same order because OleDb binds by position.
                                da.UpdateCommand = New OleDbCommand("update Learner_Info set LuritsNumber = @LuritsNumber, TSStatusFlag = @TSStatusFlag, TSReasonCode = @TSReasonCode, TSDateLastUpdate = @TSDateLastUpdate, TSLastUpdatedBy = @TSLastUpdatedBy, LURITSStatus = @LURITSStatus ")
                                da.UpdateCommand.CommandText &= ", TSTransactionCategory = @TSTransactionCategory " &
                                "where ID = @ID"
                                da.UpdateCommand.Connection = dbConnection
                                da.UpdateCommand.Parameters.Add("@LuritsNumber", OleDbType.Integer).Value = If(luritsNumber = "", DBNull.Value, Integer.Parse(luritsNumber))
                                da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = feed_back_status_id
                                da.UpdateCommand.Parameters.Add("@TSReasonCode", OleDbType.Integer).Value = school_reason_code
                                da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = current_date_time_obj
                                da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "Learner feedback program"
                                da.UpdateCommand.Parameters.Add("@LURITSStatus", OleDbType.VarChar).Value = luritsStatus
                                da.UpdateCommand.Parameters.Add("@TSTransactionCategory", OleDbType.Integer).Value = 7
                                da.UpdateCommand.Parameters.Add("@ID", OleDbType.Integer).Value = ds.Tables(0).Rows(i)("ID")
                                da.Update(ds)
                                Call da.UpdateCommand.Parameters.Clear()
                                da.UpdateCommand.Dispose()
                                ' Only the first matching row is updated for each learner record.
                                ' The jump also bypasses the not-found log below.
                                GoTo NextFeedbackRecord
                            End If
                            ' This is the general learner update, reached when the link-delete
                            ' condition above does not hold.
                            ds.Tables(0).Rows(i)("TSStatusFlag") = feed_back_status_id
                            ds.Tables(0).Rows(i)("TSReasonCode") = school_reason_code
                            ds.Tables(0).Rows(i)("TSDateLastUpdate") = current_date_time_obj
                            ds.Tables(0).Rows(i)("TSLastUpdatedBy") = "Learner feedback program"
                            ' Category 4 records that are not link deletes always get LURITSStatus
                            ' N.
                            If transaction_category_id = "4" Then
                                luritsStatus = "N"
                                ds.Tables(0).Rows(i)("LURITSStatus") = luritsStatus
                            End If
                            ' For categories 5, 11 and 12, status 5 moves the row to transaction
                            ' category 7. The same condition is repeated below for the SQL text
                            ' and for its parameter, so all three must be changed together.
                            Select Case transaction_category_id
                                Case "5", "11", "12"
                                    If feed_back_status_id = "5" Then
                                        ds.Tables(0).Rows(i)("TSTransactionCategory") = 7
                                    End If
                            End Select
                            ' Optional clauses are appended in a fixed order: LuritsNumber when
                            ' luritsFnd is True, LURITSStatus for category 4,
                            ' TSTransactionCategory for 5, 11 or 12 with status 5, then the ID
                            ' filter. The Add calls below repeat that order, so a new clause needs
                            ' its Add in the same position.
                            da.UpdateCommand = New OleDbCommand("update Learner_Info set TSStatusFlag = @TSStatusFlag, TSReasonCode = @TSReasonCode, TSDateLastUpdate = @TSDateLastUpdate, TSLastUpdatedBy = @TSLastUpdatedBy ")
                            If luritsFnd = True Then
                                da.UpdateCommand.CommandText &= ",LuritsNumber = @LuritsNumber "
                            End If
                            If transaction_category_id = "4" Then
                                da.UpdateCommand.CommandText &= ",LURITSStatus = @LURITSStatus "
                            End If
                            Select Case transaction_category_id
                                Case "5", "11", "12"
                                    If feed_back_status_id = "5" Then
                                        da.UpdateCommand.CommandText &= ", TSTransactionCategory = @TSTransactionCategory "
                                    End If
                            End Select
                            da.UpdateCommand.CommandText &= "where ID = @ID"
                            da.UpdateCommand.Connection = dbConnection
                            da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = feed_back_status_id
                            da.UpdateCommand.Parameters.Add("@TSReasonCode", OleDbType.Integer).Value = school_reason_code
                            da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = current_date_time_obj
                            da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "Learner feedback program"
                            If luritsFnd = True Then
                                ' This persists the LuritsNumber that was assigned to the row
                                ' after the AccessionNo match.
                                da.UpdateCommand.Parameters.Add("@LuritsNumber", OleDbType.Integer).Value = Integer.Parse(luritsNumber)
                            End If
                            If transaction_category_id = "4" Then
                                da.UpdateCommand.Parameters.Add("@LURITSStatus", OleDbType.VarChar).Value = luritsStatus
                            End If
                            Select Case transaction_category_id
                                Case "5", "11", "12"
                                    If feed_back_status_id = "5" Then
                                        da.UpdateCommand.Parameters.Add("@TSTransactionCategory", OleDbType.Integer).Value = 7
                                    End If
                            End Select
                            da.UpdateCommand.Parameters.Add("@ID", OleDbType.Integer).Value = ds.Tables(0).Rows(i)("ID")
                            da.Update(ds)
                            Call da.UpdateCommand.Parameters.Clear()
                            da.UpdateCommand.Dispose()
                            GoTo NextFeedbackRecord
                        End If
                    Loop 'loop for searching for the nested table row 
                    ' This point is reached only when the scan runs out of rows without an update.
                    ' A not-found entry is written unless writestream is Nothing or
                    ' luritsInterfaceErrorCat was set.
                    If Not writestream Is Nothing AndAlso Not luritsInterfaceErrorCat Then
                        writestream.WriteLine("Feedback file:  " & foundFile)


                        writestream.WriteLine("Learner Not Found:  " &
                           vbCrLf & "AccessionNo:  " & accession_number & vbCrLf & "LuritsNo   :  " & luritsNumber & vbCrLf)
                        ' luritsFnd can be True here only when an AccessionNo match was then
                        ' passed over by the problem-header check. The row's new LuritsNumber then
                        ' stays in ds without being written.
                        If luritsFnd = True Then writestream.WriteLine("Record Updated based on AccessionNo" & vbCrLf)
                    End If
' This label is the target for skipped records, for updated records, and for records that fall
' through the not-found logging.
NextFeedbackRecord:


                Next 'outer looping
                'learner nodes looping ends
            Case "13", "14", "15", "16", "17"
                Dim personnel_record_nodes As XmlNodeList
                Dim personnel_id_number As String
                Dim personnel_record_element As XmlElement
                Dim luritsPersonnelID As String = ""
                Dim isStaff As Boolean = False
                Dim personnelType As String
                If problemHeaderType.Equals("") Then
                    ' Personnel records are selected with the same type rules as school and
                    ' learner records.
                    personnel_record_nodes = xmlp.getAnyNodeSet("//Record[@type=""3"" or @type=""4""]")
                Else
                    personnel_record_nodes = xmlp.getAnyNodeSet("//Record[@type=""2""]")
                End If
                If personnel_record_nodes Is Nothing Then
                    My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                    Exit Sub
                End If
                ' This value is replaced inside the loop for each record, which reads its own
                ' PersonnelIDNumber.
                personnel_id_number =
                   xmlp.getAnyNodeValueInNodeSet("./PersonnelIDNumber",
                   personnel_record_nodes.Item(0))
                For Each personnel_record_element In personnel_record_nodes
                    Dim luritsStatus As String
                    ' Only Records directly under a PersonnelBiographical element are handled. The
                    ' name is compared case-insensitively.
                    If Not String.Equals(personnel_record_element.ParentNode.Name, "PersonnelBiographical", StringComparison.InvariantCultureIgnoreCase) Then
                        Continue For
                    End If
                    luritsStatus = "R"
                    personnel_id_number = xmlp.getAnyNodeValueInNodeSet("./PersonnelIDNumber", personnel_record_element)
                    personnelType = xmlp.getAnyNodeValueInNodeSet("./PersonnelType", personnel_record_element)

                    ' Only a PersonnelType equal to Educator, ignoring case, uses the Educators
                    ' table. Any other value, or a missing one, is treated as staff.
                    If String.Equals(personnelType, "Educator", StringComparison.InvariantCultureIgnoreCase) Then
                        isStaff = False
                    Else
                        isStaff = True
                    End If
                    If isStaff Then
                        sql = "select * from StaffMembers where TSStatusFlag <> 0"
                    Else
                        sql = "select * from Educators where TSStatusFlag <> 0"
                    End If
                    ' The table is reloaded for every record because each record may target a
                    ' different table. Earlier updates are therefore read back fresh from the
                    ' database.
                    getRows(sql)
                    If ds.Tables(0).Rows.Count <= 0 Then
                        My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                        Exit Sub
                    End If
                    If personnel_id_number Is Nothing Then
                        My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                        Exit Sub
                    End If
                    If transaction_category_id.Equals("13") Then
                        luritsPersonnelID = xmlp.getAnyNodeValueInNodeSet("./LURITSPersonnelID", personnel_record_element)
                        ' Category 13 records whose LURITSPersonnelID is missing, empty or
                        ' whitespace are skipped silently.
                        If String.IsNullOrWhiteSpace(luritsPersonnelID) Then
                            Continue For
                        End If
                    End If
                    If transaction_category_id.Equals("13") Then
                        luritsPersonnelID = xmlp.getAnyNodeValueInNodeSet("./LURITSPersonnelID", personnel_record_element)
                        If luritsPersonnelID Is Nothing Then
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                            Exit Sub
                        End If
                    End If
                    If problemHeaderType.Equals("") Then
                        feed_back_status_id = xmlp.getAnyNodeValueInNodeSet("./StatusID", personnel_record_element)
                        If feed_back_status_id Is Nothing Then
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                            Exit Sub
                        End If
                        If feed_back_status_id = "" Then
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                            Exit Sub
                        End If
                    Else
                        ' Records under a problem header get status "4", as for the other record
                        ' kinds.
                        feed_back_status_id = 4
                    End If
                    If problemHeaderType.Equals("") Then
                        school_reason_code = xmlp.getAnyNodeValueInNodeSet("./ReasonCodeID ", personnel_record_element)
                        If school_reason_code Is Nothing Then
                        ElseIf school_reason_code = "" Then
                            school_reason_code = "0"
                        End If
                    Else
                        If problemHeaderType.Equals("NoEMISNumber") Then
                            resetSequenceNumber(emisNumber, transaction_category_id, 0)
                            school_reason_code = "7"
                        ElseIf problemHeaderType.Equals("UnexpectedSequenceNumber") Then
                            school_reason_code = "8"
                        ElseIf problemHeaderType.Equals("InvalidSchoolStatus") Then
                            resetSequenceNumber(emisNumber, transaction_category_id, 0)
                            school_reason_code = "9"
                        Else 'UnrecognisedHeaderError
                            school_reason_code = "10"
                        End If

                        If (My.Computer.FileSystem.FileExists(foundFile)) Then
                            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                        End If

                    End If
                    ' The scan stops at the first row whose IDNumber matches. Later rows with the
                    ' same IDNumber are left unchanged.
                    i = 0

                    Do While i < ds.Tables(0).Rows.Count

                        If Not ds.Tables(0).Rows(i)("IDNumber") = personnel_id_number Then
                            i = i + 1
                        ElseIf Not problemHeaderType.Equals("") AndAlso Not ds.Tables(0).Rows(i)("TSStatusFlag") <> "0" Then
                            i = i + 1
                        Else

                            ' With status 5, category 13 takes the LURITS personnel ID as its
                            ' LuritsNumber and moves to category 14. Category 17 with status 5
                            ' also moves to 14.
                            If transaction_category_id.Equals("13") And feed_back_status_id = "5" Then
                                ds.Tables(0).Rows(i)("LuritsNumber") = luritsPersonnelID
                                ds.Tables(0).Rows(i)("TSTransactionCategory") = 14
                            End If
                            If transaction_category_id.Equals("17") And feed_back_status_id = "5" Then
                                ds.Tables(0).Rows(i)("TSTransactionCategory") = 14
                            End If
                            ds.Tables(0).Rows(i)("TSStatusFlag") = feed_back_status_id
                            ds.Tables(0).Rows(i)("TSReasonCode") = school_reason_code
                            ds.Tables(0).Rows(i)("TSDateLastUpdate") = current_date_time_obj
                            If isStaff Then
                                ds.Tables(0).Rows(i)("TSLastUpdatedBy") = "Staff feedback program"
                            Else
                                ds.Tables(0).Rows(i)("TSLastUpdatedBy") = "Educator feedback program"
                            End If
                            ' For category 13, status 5 gives R and status 4 gives N. Any other
                            ' status keeps the R set at the start of the loop.
                            If transaction_category_id = "13" Then
                                If feed_back_status_id.Equals("5") Then
                                    luritsStatus = "R"
                                ElseIf feed_back_status_id.Equals("4") Then
                                    luritsStatus = "N"
                                End If
                                ds.Tables(0).Rows(i)("LURITSStatus") = luritsStatus
                            End If
                            ' There are two command shapes. Category 13 with status 5 sets every
                            ' column. Otherwise a base set is extended with LURITSStatus for 13
                            ' and with TSTransactionCategory for 17 with status 5.
                            If transaction_category_id.Equals("13") And feed_back_status_id = "5" Then
                                da.UpdateCommand = New OleDbCommand("update " & IIf(isStaff, "StaffMembers", "Educators") & " set LuritsNumber = @LuritsNumber, " &
                                           "TSTransactionCategory = @TSTransactionCategory," &
                                           "TSStatusFlag = @TSStatusFlag, " &
                                           "TSReasonCode = @TSReasonCode, " &
                                           "TSDateLastUpdate = @TSDateLastUpdate, " &
                                           "TSLastUpdatedBy = @TSLastUpdatedBy, " &
                                           "LURITSStatus = @LURITSStatus " &
                                           "where IDNumber = @IDNumber")

                            Else

                                da.UpdateCommand = New OleDbCommand("update " & IIf(isStaff, "StaffMembers", "Educators") & " set TSStatusFlag = @TSStatusFlag, " &
                                               "TSReasonCode = @TSReasonCode, " &
                                               "TSDateLastUpdate = @TSDateLastUpdate, " &
                                               "TSLastUpdatedBy = @TSLastUpdatedBy ")
                                If transaction_category_id = "13" Then
                                    da.UpdateCommand.CommandText &= ",LURITSStatus = @LURITSStatus "
                                End If
                                If transaction_category_id.Equals("17") And feed_back_status_id = "5" Then
                                    da.UpdateCommand.CommandText &= ",TSTransactionCategory = @TSTransactionCategory "
                                End If
                                da.UpdateCommand.CommandText &= " where IDNumber = @IDNumber"

                            End If
                            da.UpdateCommand.Connection = dbConnection
                            ' The parameters are added in the order of the placeholders above:
                            ' LuritsNumber and category first, then status, reason, date, user,
                            ' LURITSStatus and IDNumber.
                            If transaction_category_id.Equals("13") And feed_back_status_id = "5" Then
                                da.UpdateCommand.Parameters.Add("@LuritsNumber", OleDbType.Integer).Value = luritsPersonnelID
                                da.UpdateCommand.Parameters.Add("@TSTransactionCategory", OleDbType.Integer).Value = 14
                            End If
                            da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = feed_back_status_id
                            da.UpdateCommand.Parameters.Add("@TSReasonCode", OleDbType.Integer).Value = school_reason_code
                            da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = current_date_time_obj
                            If isStaff Then
                                da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "Staff feedback program"
                            Else

                                da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "Educator feedback program"

                            End If
                            If transaction_category_id = "13" Then
                                da.UpdateCommand.Parameters.Add("@LURITSStatus", OleDbType.VarChar).Value = luritsStatus
                            End If
                            If transaction_category_id.Equals("17") And feed_back_status_id = "5" Then
                                da.UpdateCommand.Parameters.Add("@TSTransactionCategory", OleDbType.Integer).Value = 14
                            End If

                            ' The WHERE clause filters on IDNumber, so every row in the table with
                            ' this IDNumber is updated, not only row i.
                            da.UpdateCommand.Parameters.Add("@IDNumber", OleDbType.VarChar).Value = ds.Tables(0).Rows(i)("IDNumber")

                            da.Update(ds)
                            Call da.UpdateCommand.Parameters.Clear()
                            da.UpdateCommand.Dispose()
                            ' Only one row per personnel record is handled, after which the next
                            ' record is read.
                            Exit Do
                        End If 'found record or do loop terminating
                    Loop 'search record do loop

                Next ' personnel record element for loop
            Case "30"
                ' Category 30 is handled entirely by UpdateANA2012AnaFinalMark. Afterwards the
                ' file moves to updated if it is still in place.
                UpdateANA2012AnaFinalMark(foundFile, transaction_category_id)
            Case Else
                ' Categories not listed above send the file to errors without touching the
                ' database.
                My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
                Exit Sub
        End Select
        ' Reaching this point without the file having been moved to errors counts as success, and
        ' the file is moved from receiving to updated, overwriting any file of the same name
        ' there.
        If My.Computer.FileSystem.FileExists(foundFile) Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\updated\"), True)
            Exit Sub
        End If
    End Sub

End Class
