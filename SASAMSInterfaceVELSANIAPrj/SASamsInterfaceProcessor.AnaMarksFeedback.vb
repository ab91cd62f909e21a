Imports System.Data.OleDb
Imports SASAMSInterfaceHelpers
Imports System.Data.SqlClient
Imports TaskScheduler
Imports System.Configuration
Imports System.Text

Partial Public Class SASamsInterfaceProcessor

#Region " Class local variables declarations "

#End Region

#Region "ANA Marks XML Interface Subs"
    ''' <summary>
    ''' This method builds the XML ANA Marks interface nodes.
    ''' </summary>
    Public Sub BuildAnaMarksXML(ByVal learnerID As String, ByVal luritsNumber As String)
        Dim ctr As Object
        ' Get the table values into the dataset.
        dsPrevious = ds

        Try
            getRows(BuildAnaMarksSelectCmd(learnerID))
            Dim anaMark As String
            Dim anaYear As String
            Dim luritsCode As String
            ctr = 0

            Dim year As Object = Format(DateTime.Now, "yyyy")

            While ctr < ds.Tables(0).Rows.Count
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "LearnerANAMark", Nothing, Nothing, Nothing)
                topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "3", Nothing)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, luritsNumber)

                ' get the year
                anaYear = GetItemValue(ctr, "DataYear")

                ' Get the Lurits Code
                luritsCode = GetItemValue(ctr, "LuritsCode")

                ' Get the Ana Mark
                anaMark = GetItemValue(ctr, "Mark")

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ANAYear", Nothing, Nothing, anaYear)

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ANASubject", Nothing, Nothing, luritsCode)

                nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ANAMark", Nothing, Nothing, anaMark)

                ctr += 1
            End While

            ds = dsPrevious

        Catch ex As Exception
            ds = dsPrevious
            Throw
        End Try


    End Sub

    Public Sub CreateLearnerANAMarks(ByVal learnerID As String, ByVal luritsNumber As String)
        Dim year As Object = String.Empty

        ' ANAYear here is the current year, not a DataYear read from the database.
        year = Format(DateTime.Now, "yyyy")
        Try
            ' Each list entry with the given learner ID becomes one type 3 record. An exception
            ' stops the loop, and nodes already added stay in the document.
            For Each Learner As LearnerAnaMarks In LearnersANAMarksList
                If Learner.LearnerID = learnerID Then
                    topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode0, "LearnerANAMark", Nothing, Nothing, Nothing)
                    topLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "Record", "type", "3", Nothing)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "EmisNumber", Nothing, Nothing, emisNumber)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "LearnerNumber", Nothing, Nothing, luritsNumber)
                    ' get the year
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ANAYear", Nothing, Nothing, year)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ANASubject", Nothing, Nothing, Learner.Subject)
                    nextLayoutNode3 = xmlp.addChildOfChild(topLayoutNode3, "ANAMark", Nothing, Nothing, Learner.AnaMark)
                End If
            Next
        Catch ex As Exception
        End Try


    End Sub


    ''' <summary>
    ''' Gets the command with the parameters for the select statement.  
    ''' It selects marks for all learners in the database.
    ''' </summary>
    ''' <returns>The select command.</returns>
    Private Function BuildAnaMarksSelectCmd() As String
        ' Only marks with TSStatusFlag 3, TSTransactionCategory 30 and a DataYear equal to the
        ' current four-digit year are selected.
        Dim cmdStr As String
        Dim year As String = Format(DateTime.Now, "yyyy")
        Dim sb As StringBuilder

        sb = New StringBuilder

        With sb
            ' Three selects joined by UNION ALL give one Mark column each for the home language,
            ' the first additional language and mathematics. The subject is matched by a built
            ' name: Lang_HL "English" in grade 3 gives "English Home Language (GR 3)". UNION ALL
            ' keeps every row and removes no duplicates.
            .Append(" select Ana2012FinalMarks.LearnerID, Subjects.LuritsCode, Ana2012FinalMarks.Mark_HL as Mark,Ana2012FinalMarks.DataYear from ")
            .Append(" Subjects, LearnerSubjects, Ana2012FinalMarks ")
            .Append(" where (Subjects.Id = LearnerSubjects.SubjectId) and (ana2012FinalMarks.LearnerId = LearnerSubjects.LearnerId) ")
            .Append(" and (Ana2012FinalMarks.Grade = LearnerSubjects.Grade ) and (Ana2012FinalMarks.TSStatusFlag= " & "3" & ")")
            .Append(" and (Ana2012FinalMarks.TSTransactionCategory= " & "30" & ") ")
            .Append(" and (Subjects.Name =Ana2012FinalMarks.Lang_HL & ' Home Language (GR ' &  LearnerSubjects.Grade & ')')")
            .Append(" and (Ana2012FinalMarks.DataYear='" + year + "')")

            .Append(" UNION ALL")
            .Append(" select Ana2012FinalMarks.LearnerID,Subjects.LuritsCode, Ana2012FinalMarks.Mark_FAL as Mark,Ana2012FinalMarks.DataYear from ")
            .Append(" Subjects, LearnerSubjects,Ana2012FinalMarks")
            .Append(" where (Subjects.Id = LearnerSubjects.SubjectId) and (ana2012FinalMarks.LearnerId = LearnerSubjects.LearnerId)")
            .Append(" and (Ana2012FinalMarks.Grade = LearnerSubjects.Grade ) and (Ana2012FinalMarks.TSStatusFlag= " & "3" & ")")
            .Append(" and (Ana2012FinalMarks.TSTransactionCategory= " & "30" & ") ")
            .Append(" and (Subjects.Name =Ana2012FinalMarks.Lang_FAL & ' First Additional Language (GR ' &  LearnerSubjects.Grade & ')')")
            .Append(" and (Ana2012FinalMarks.DataYear='" + year + "')")

            .Append(" UNION ALL ")
            .Append(" select Ana2012FinalMarks.LearnerID,Subjects.LuritsCode, Ana2012FinalMarks.Mark_MATH as Mark,Ana2012FinalMarks.DataYear from ")
            .Append(" Subjects,LearnerSubjects,Ana2012FinalMarks ")
            .Append(" where (Subjects.Id = LearnerSubjects.SubjectId) and (ana2012FinalMarks.LearnerId = LearnerSubjects.LearnerId) ")
            .Append(" and (Ana2012FinalMarks.Grade = LearnerSubjects.Grade ) and (Ana2012FinalMarks.TSStatusFlag= " & "3" & ") ")
            .Append(" and (Ana2012FinalMarks.TSTransactionCategory= " & "30" & ") ")
            .Append(" and (Subjects.Name = 'Mathematics' & ' (GR ' &  LearnerSubjects.Grade & ')') ")
            .Append(" and (Ana2012FinalMarks.DataYear='" + year + "')")
        End With
        cmdStr = sb.ToString

        Return cmdStr

    End Function
    ''' <summary>
    ''' Gets the command with the parameters for the select statement.  
    ''' It selects marks for a learner.
    ''' </summary>
    ''' <returns>The select command.</returns>
    Private Function BuildAnaMarksSelectCmd(ByVal learnerID As String) As String
        Dim cmdStr As String
        Dim year As String = Format(DateTime.Now, "yyyy")
        Dim sb As StringBuilder

        sb = New StringBuilder

        With sb
            .Append(" select Subjects.LuritsCode, Ana2012FinalMarks.Mark_HL as Mark,Ana2012FinalMarks.DataYear from ")
            .Append(" Subjects, LearnerSubjects, Ana2012FinalMarks ")
            .Append(" where (Subjects.Id = LearnerSubjects.SubjectId) and (ana2012FinalMarks.LearnerId = LearnerSubjects.LearnerId) ")
            .Append(" and (Ana2012FinalMarks.Grade = LearnerSubjects.Grade ) and (Ana2012FinalMarks.TSStatusFlag= " & "3" & ") and (LearnerSubjects.LearnerId= " & "{0}" & ") ")
            .Append(" and (Ana2012FinalMarks.TSTransactionCategory= " & "30" & ") ")
            .Append(" and (Subjects.Name =Ana2012FinalMarks.Lang_HL & ' Home Language (GR ' &  LearnerSubjects.Grade & ')')")
            .Append(" and (Ana2012FinalMarks.DataYear='" + year + "')")

            .Append(" UNION ALL")
            .Append(" select Subjects.LuritsCode, Ana2012FinalMarks.Mark_FAL as Mark,Ana2012FinalMarks.DataYear from ")
            .Append(" Subjects, LearnerSubjects,Ana2012FinalMarks")
            .Append(" where (Subjects.Id = LearnerSubjects.SubjectId) and (ana2012FinalMarks.LearnerId = LearnerSubjects.LearnerId)")
            .Append(" and (Ana2012FinalMarks.Grade = LearnerSubjects.Grade ) and (Ana2012FinalMarks.TSStatusFlag= " & "3" & ") and (LearnerSubjects.LearnerId=" & "{0}" & ")")
            .Append(" and (Ana2012FinalMarks.TSTransactionCategory= " & "30" & ") ")
            .Append(" and (Subjects.Name =Ana2012FinalMarks.Lang_FAL & ' First Additional Language (GR ' &  LearnerSubjects.Grade & ')')")
            .Append(" and (Ana2012FinalMarks.DataYear='" + year + "')")

            .Append(" UNION ALL ")
            .Append(" select Subjects.LuritsCode, Ana2012FinalMarks.Mark_MATH as Mark,Ana2012FinalMarks.DataYear from ")
            .Append(" Subjects,LearnerSubjects,Ana2012FinalMarks ")
            .Append(" where (Subjects.Id = LearnerSubjects.SubjectId) and (ana2012FinalMarks.LearnerId = LearnerSubjects.LearnerId) ")
            .Append(" and (Ana2012FinalMarks.Grade = LearnerSubjects.Grade ) and (Ana2012FinalMarks.TSStatusFlag= " & "3" & ") and (LearnerSubjects.LearnerId=" & "{0}" & ") ")
            .Append(" and (Ana2012FinalMarks.TSTransactionCategory= " & "30" & ") ")
            .Append(" and (Subjects.Name = 'Mathematics' & ' (GR ' &  LearnerSubjects.Grade & ')') ")
            .Append(" and (Ana2012FinalMarks.DataYear='" + year + "')")

        End With
        ' Format puts the same learner ID into all three {0} slots. The ID goes in unquoted, so it
        ' is compared as a number. The SQL text has no other braces, which String.Format would
        ' reject.
        cmdStr = String.Format(sb.ToString, learnerID)
        Return cmdStr

    End Function

#End Region

#Region " UpdateControlFields "
    ''' <summary>
    ''' This updates the learner and the ANA final mark records in the Access tables, setting
    ''' the latest file name sent and the date last updated.
    ''' </summary>
    Public Sub UpdateControlFields(ByVal transactionCategoryId As String, ByVal rowIndex As Integer)
        ' Both updates read the ID of row rowIndex in ds. Learner_Info is updated first, then that
        ' learner's mark rows.
        UpdateLearnerinfoControlFields(rowIndex)
        UpdateAnaFinalMark(rowIndex)
    End Sub
    ''' <summary>
    ''' This updates the ANA learners records in Access and sets the latest file name sent
    ''' and the date last updated.
    ''' </summary>
    Private Sub UpdateLearnerinfoControlFields(ByVal rowIndex As Integer)

        Dim cmdStr As String
        Dim ID As Object
        ID = ds.Tables(0).Rows(rowIndex).Item("ID")

        cmdStr = "UPDATE Learner_Info SET"
        cmdStr = cmdStr & " TSSentFileName = @TSSentFileName,"
        ' CType gives the date in the current culture's format, and it is embedded as quoted text.
        cmdStr = cmdStr & " TSDateLastUpdate = '" & CType(DateTime.Now, String) & "',"
        cmdStr = cmdStr & " TSLastUpdatedBy = 'ANA marks extract'"

        cmdStr = cmdStr & " where ID = " & ID

        Try
            da.UpdateCommand = New OleDbCommand(cmdStr, dbConnection)
            ' An unset fileName is sent as an empty string, not as null.
            da.UpdateCommand.Parameters.Add("@TSSentFileName", OleDbType.VarChar).Value = If(fileName, String.Empty)
            If da.UpdateCommand.Connection.State <> ConnectionState.Open Then
                da.UpdateCommand.Connection.Open()
            End If

            da.UpdateCommand.ExecuteNonQuery()

        Finally
            ' This runs whether or not the update succeeded; a failure goes on to the caller.
            da.UpdateCommand.Connection.Close()
            da.UpdateCommand.Dispose()
        End Try


    End Sub
    ''' <summary>
    '''  This updates the learners final ANA mark in Access and sets the latest file name sent
    ''' and other control fields.
    ''' </summary>
    Private Sub UpdateAnaFinalMark(ByVal rowindex As Integer)

        Dim cmdStr As String
        Dim ID As Integer
        ' The ID must be non-null and convertible to Integer. This conversion happens outside the
        ' Try.
        ID = ds.Tables(0).Rows(rowindex).Item("ID")

        cmdStr = "UPDATE Ana2012FinalMarks SET"
        cmdStr = cmdStr & " TSSentFileName = @TSSentFileName,"
        cmdStr = cmdStr & " DateLastUpdate = '" & CType(DateTime.Now, String) & "',"
        cmdStr = cmdStr & " TSLastUpdatedBy = 'ANA marks extract'"

        ' Ana2012FinalMarks.LearnerID holds the Learner_Info ID, so every mark row of the learner
        ' gets the file name.
        cmdStr = cmdStr & " where LearnerID = " & ID

        Try
            da.UpdateCommand = New OleDbCommand(cmdStr, dbConnection)
            da.UpdateCommand.Parameters.Add("@TSSentFileName", OleDbType.VarChar).Value = If(fileName, String.Empty)
            If da.UpdateCommand.Connection.State <> ConnectionState.Open Then
                da.UpdateCommand.Connection.Open()
            End If

            da.UpdateCommand.ExecuteNonQuery()

        Finally
            da.UpdateCommand.Connection.Close()
            da.UpdateCommand.Dispose()
        End Try
    End Sub

#End Region

#Region "Finalize ANA XML Interface Header and Trailer"
    ''' <summary>
    ''' This method sets the top and child nodes for the Header and Trailer sections of the ANA marks interface.
    ''' It also adds the top level nodes to the XML interface file.
    ''' </summary>
    Private Sub FinalizeANAXMLInterface(ByVal transactionCategoryId As String, ByVal numberOfRecords As Integer)
        Dim createdBy As Object = "SASAMSInterfaceProcessor"
        ' This gives text such as "2024-03-15".
        Dim DateCreated As Object = Format(DateTime.Now, "yyyy-MM-dd")

        ' Write to the header.
        topHeaderNode = xmlp.addChildOfChild(headerNode, "Record", "type", "1", Nothing)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "Filename", Nothing, Nothing, fileName)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "ProvinceID", Nothing, Nothing, provinceId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "EmisNumber", Nothing, Nothing, emisNumber)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "StatusID", Nothing, Nothing, schoolStatusId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "TransactionCategoryID", Nothing, Nothing, transactionCategoryId)
        ' The SequenceNumber node takes the field's value as it stands after this call, so the
        ' call must stay before that node.
        getSequenceNumber(transactionCategoryId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "SequenceNumber", Nothing, Nothing, sequenceNumber)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "DateCreated", Nothing, Nothing, DateCreated)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "CreatedBy", Nothing, Nothing, createdBy)

        'Write to the trailer.
        trailerNode = xmlp.addChildOfChild(rootNode, "Trailer", Nothing, Nothing, Nothing)
        topTrailerNode = xmlp.addChildOfChild(trailerNode, "Record", "type", "9", Nothing)
        nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "FileName", Nothing, Nothing, fileName)
        ' The count comes from the caller and is not counted from the nodes written.
        nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "NumberOfRecords", Nothing, Nothing, numberOfRecords)

    End Sub

#End Region

#Region "Update LearnerBiographical Info"

    Private Sub UpdateANA2012AnaFinalMark(ByVal foundFile As String, ByVal transactionCategoryId As String)

        ' This method reads the xml feedback file and looks for each learner in the records of the access database.
        ' It then updates the luritsnumber (LuritsNumber) of the learner found in the access database
        ' when it is still empty there.
        ' Moreover, the status flag of the learner is updated to reflect that change.

        ' Get the learner number from the xml file.
        Dim luritsNumber As String
        Dim foundLearner As Boolean
        Dim status As String
        Dim luritsStatus As String
        Dim learnerNode As Xml.XmlElement
        Dim selectPath As Object = "//"
        Dim updateNodes As Xml.XmlNodeList
        Dim accessionNumber As String
        Dim count As Integer
        Dim reasonCode As String
        Dim updateLuritsNumberInAccessTable As Boolean = False
        foundLearner = False
        Dim recordEmisNumber As String

        ' read the xml file and extract the nodes individually 
        selectPath = selectPath & "LearnerBiographical/"
        selectPath = selectPath & "Record"
        ' With no header problem, learner records of type 3 or 4 are read, giving
        ' //LearnerBiographical/Record[@type="3" or @type="4"]. When the header reported a
        ' problem, only type 2 records are read.
        If problemHeaderType.Equals("") Then
            updateNodes = xmlp.getAnyNodeSet(selectPath & "[@type=" & """" & "3" & """" & " or " & "@type=" & """" & "4" & """" & "]")

        Else
            updateNodes = xmlp.getAnyNodeSet(selectPath & "[@type=" & """" & "2" & """" & "]")

        End If

        ' Only a Nothing result moves the file to errors. An empty node list just runs the loop
        ' below zero times.
        If updateNodes Is Nothing Then
            Movefile(foundFile)
            Exit Sub
        End If

        ' Only learners with a non-zero status flag are candidates. If there are none, the whole
        ' file goes to errors.
        sql = "select * from Learner_Info where TSStatusFlag <> 0"
        getRows(sql)

        If ds.Tables(0).Rows.Count <= 0 Then
            Movefile(foundFile)
            Exit Sub
        End If

        For Each learnerNode In updateNodes
            count += 1


            updateLuritsNumberInAccessTable = False
            foundLearner = False
            luritsStatus = "R"

            luritsNumber = xmlp.getAnyNodeValueInNodeSet("./LearnerNumber", learnerNode)


            ' A record without a accessionNumber element stops the whole file. Records already
            ' processed keep their updates, and the rest are not read.
            If luritsNumber Is Nothing Then
                ' the xml node was not found.
                ' Copy the file to the errors directory
                Movefile(foundFile)
                Exit Sub
            End If
            ' skip the records in the xml file that have no learner number
            If luritsNumber.Equals("") Or luritsNumber.Equals("0") Then
                Continue For
            End If

            accessionNumber = xmlp.getAnyNodeValueInNodeSet("./AccessionNo", learnerNode)
            recordEmisNumber = xmlp.getAnyNodeValueInNodeSet("./EmisNumber", learnerNode)

            ' The file is rejected only when both elements are missing. If just one is missing,
            ' processing continues with Nothing for it.
            If accessionNumber Is Nothing And recordEmisNumber Is Nothing Then
                ' the xml node was not found.
                ' Copy the file to the errors directory
                Movefile(foundFile)
                Exit Sub
            End If

            If problemHeaderType.Equals("") Then
                status = xmlp.getAnyNodeValueInNodeSet("./StatusID", learnerNode)

                If status Is Nothing Then
                    ' the xml node was not found.
                    ' Copy the file to the errors directory
                    Movefile(foundFile)
                    Exit Sub
                End If
                If status = "" Then
                    Movefile(foundFile)
                    Exit Sub
                End If
            Else
                ' A header problem forces status 4, which UpdateANALearnerInfo turns into
                ' LURITSStatus "P".
                status = 4
            End If

            ' When problemHeaderType is set, this call also moves the file to errors. It is called
            ' once per record.
            reasonCode = GetInputreasonCode(foundFile, transactionCategoryId, learnerNode)

            ' Select one learner, against the list of learners in the access database. 

            ' loop the record for the access data base. 

            Dim learnerCtr As Integer
            'If found then update the updateAccessluritsnumber to true, and the foundlearner to true
            ' Otherwis, update the update AccessLuritsnumber to false and foundlearner to false. 
            learnerCtr = 0
            While learnerCtr < ds.Tables(0).Rows.Count

                ' Learners are matched on AccessionNo, not on the learner number.
                If Not ds.Tables(0).Rows(learnerCtr).Item("AccessionNo") = accessionNumber Then
                    learnerCtr += 1
                    Continue While
                End If

                ' The learner number from the file is written into the row only when the row has
                ' no LuritsNumber yet.
                If IsDBNull(ds.Tables(0).Rows(learnerCtr).Item("LuritsNumber")) Or (ds.Tables(0).Rows(learnerCtr).Item("LuritsNumber") Is Nothing) Then
                    ' the luritsnumber is empty in the access database so insert it from the xml file.
                    If ds.Tables(0).Rows(learnerCtr).Item("AccessionNo") = accessionNumber Then
                        updateLuritsNumberInAccessTable = True
                        ds.Tables(0).Rows(learnerCtr).Item("LuritsNumber") = Integer.Parse(luritsNumber)
                    Else
                        learnerCtr += 1
                        Continue While
                    End If
                End If

                'if the luritsnumber is updated then foundleaner is set to false, otherwise is true.
                If updateLuritsNumberInAccessTable Then
                    foundLearner = False
                Else
                    foundLearner = True
                End If

                If Not problemHeaderType.Equals("") AndAlso Not (ds.Tables(0).Rows(learnerCtr).Item("TSStatusFlag") <> "0") Then

                    learnerCtr += 1
                    Continue While
                End If

                ' This must run before the marks update: it commits the learner row edits through
                ' da.Update while ds still holds Learner_Info rows, and the next call swaps ds
                ' out.
                UpdateANALearnerInfo(status, luritsNumber, learnerCtr, luritsStatus, reasonCode)
                UpdateANA2012AnaFinalMarkTable(status, reasonCode, learnerCtr)
                ' A learner that reaches the updates goes straight to the next XML record, so the
                ' log entry and the General_Info update below run only when no Access row was
                ' updated for this record.
                Continue For
            End While

            ' Write the information to the file for all the learners not found.
            WriteToLogfile(CType(foundLearner, String), foundFile, accessionNumber, updateLuritsNumberInAccessTable, luritsNumber)
            UpdateGeneralInfoTable(recordEmisNumber)

        Next
    End Sub

    Private Sub Movefile(ByVal foundFile As String)

        ' Works only for paths containing "\receiving\", and the match is case-sensitive:
        ' C:\x\receiving\f.xml becomes C:\x\errors\f.xml. Overwrite is True, so a file of the same
        ' name already in errors is replaced.
        ' A header problem moves the file on its first record, so a later record finds it gone.
        If My.Computer.FileSystem.FileExists(foundFile) Then
            My.Computer.FileSystem.MoveFile(foundFile, foundFile.Replace("\receiving\", "\errors\"), True)
        End If

    End Sub

    Private Function GetInputreasonCode(ByVal foundFile As String, ByVal transactionCategoryId As String, ByVal node As Xml.XmlElement) As String
        ' Gets the reason code of the learner record, or the code of the problem found in the header.

        Dim inputErrorId As String

        If problemHeaderType.Equals("") Then
            ' An empty or missing ReasonCodeID becomes "0".
            inputErrorId = xmlp.getAnyNodeValueInNodeSet("./ReasonCodeID ", node)
            If inputErrorId Is Nothing Then
                ' Node ReasonCodeID is not found in the xml file.
                inputErrorId = "0"
            Else
                ' Store the values of ReasonCodeID in a variable and return it. 
                If inputErrorId = "" Then
                    inputErrorId = "0"
                End If
            End If
        Else
            ' Codes 7 to 10 stand for the header problem. The sequence number is reset to 0 for a
            ' missing EMIS number or an invalid school status, but not for an unexpected sequence
            ' number. The class field emisNumber is used here.
            If problemHeaderType.Equals("NoEMISNumber") Then
                resetSequenceNumber(emisNumber, transactionCategoryId, 0)
                inputErrorId = "7"
            ElseIf problemHeaderType.Equals("UnexpectedSequenceNumber") Then
                inputErrorId = "8"
            ElseIf problemHeaderType.Equals("InvalidSchoolStatus") Then
                resetSequenceNumber(emisNumber, transactionCategoryId, 0)
                inputErrorId = "9"
            Else
                inputErrorId = "10"
            End If

            ' The file is moved on the first record, so later records in the same file find it
            ' gone.
            If My.Computer.FileSystem.FileExists(foundFile) Then
                Movefile(foundFile)
            End If
        End If
        Return inputErrorId

    End Function
    ''' <summary>
    ''' This updates the learner_info record in Access.
    ''' </summary>
    Private Sub UpdateANALearnerInfo(ByVal statusFlag As String, ByVal luritsNumber As String, ByVal rowindex As Integer, ByVal luritsStatus As String, ByVal reasonCode As String)

        ' Integer.Parse throws on text that is not numeric, and nothing in this method catches it.
        ds.Tables(0).Rows(rowindex).Item("LuritsNumber") = Integer.Parse(luritsNumber)
        ds.Tables(0).Rows(rowindex).Item("TSTransactionCategory") = 7
        ds.Tables(0).Rows(rowindex).Item("TSStatusFlag") = statusFlag
        ds.Tables(0).Rows(rowindex).Item("TSReasonCode") = reasonCode

        ' The luritsStatus passed in is always replaced here: status 4 gives "P", any other status
        ' gives "R".
        If statusFlag = "4" Then
            luritsStatus = "P"
        Else
            luritsStatus = "R"

        End If

        ds.Tables(0).Rows(rowindex).Item("LURITSStatus") = luritsStatus
        ds.Tables(0).Rows(rowindex).Item("TSDateLastUpdate") = DateTime.Now
        ds.Tables(0).Rows(rowindex).Item("TSLastUpdatedBy") = "ANA marks feedback program"


        ' OleDb binds parameters by position, not by name, so the Add calls below must follow the
        ' placeholder order in this text.
        da.UpdateCommand = New OleDbCommand("update Learner_Info set LuritsNumber = @LuritsNumber, TSStatusFlag = @TSStatusFlag, TSReasonCode = @TSReasonCode, TSDateLastUpdate = @TSDateLastUpdate, TSLastUpdatedBy = @TSLastUpdatedBy, LURITSStatus = @LURITSStatus ")
        da.UpdateCommand.CommandText &= ", TSTransactionCategory = @TSTransactionCategory "
        da.UpdateCommand.CommandText &= "where ID = @ID"

        da.UpdateCommand.Connection = dbConnection

        da.UpdateCommand.Parameters.Add("@LuritsNumber", OleDbType.Integer).Value = Integer.Parse(luritsNumber)
        da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = Integer.Parse(statusFlag)
        da.UpdateCommand.Parameters.Add("@TSReasonCode", OleDbType.Integer).Value = Integer.Parse(reasonCode)
        da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = DateTime.Now
        da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "ANA marks feedback program"
        da.UpdateCommand.Parameters.Add("@LURITSStatus", OleDbType.VarChar).Value = luritsStatus

        da.UpdateCommand.Parameters.Add("@TSTransactionCategory", OleDbType.Integer).Value = 7
        da.UpdateCommand.Parameters.Add("@ID", OleDbType.Integer).Value = ds.Tables(0).Rows(rowindex).Item("ID")

        ' Update runs UpdateCommand for each modified row of ds. The parameter values are the
        ' fixed ones set above, not taken from each row.
        da.Update(ds)
        da.UpdateCommand.Parameters.Clear()
        da.UpdateCommand.Dispose()

    End Sub

    ''' <summary>
    ''' This updates the Ana2012FinalMarks table in Access.
    ''' </summary>
    ''' <param name="statusFlag">The status flag</param>
    ''' <param name="reasonCode">The reason code for the rejected or phantom learners.</param>
    ''' <param name="rowIndex">The row that needs to be updated in the Ana2012FinalMarks table in Access.</param>
    Private Sub UpdateANA2012AnaFinalMarkTable(ByVal statusFlag As String, ByVal reasonCode As String, ByVal rowIndex As String)
        Dim id As Object
        id = ds.Tables(0).Rows(rowIndex).Item("ID")

        ' getRows below replaces ds with this learner's Ana2012FinalMarks rows, so the learner
        ' list is saved here and restored on both paths.
        dsPrevious = ds
        Try
            getRows(" SELECT * " & _
                    "FROM Ana2012FinalMarks" & _
                    " WHERE LearnerID = " & id)
            If ds.Tables(0).Rows.Count = 0 Then
                Exit Try
            End If

            ' rowIndex counts learners, not mark rows. The update below is keyed by LearnerID, so
            ' one changed mark row makes da.Update write all of this learner's rows.
            ds.Tables(0).Rows(0).Item("TSTransactionCategory") = 7
            ds.Tables(0).Rows(0).Item("TSStatusFlag") = statusFlag
            ds.Tables(0).Rows(0).Item("TSReasonCode") = reasonCode
            ds.Tables(0).Rows(0).Item("DateLastUpdate") = DateTime.Now
            ds.Tables(0).Rows(0).Item("TSLastUpdatedBy") = "ANA marks feedback program"


            ' The parameters are bound by position. The names need not match (@DateLastUpdate is
            ' added for the @TSDateLastUpdate placeholder); only the order of the Add calls
            ' counts.
            da.UpdateCommand = New OleDbCommand("update Ana2012FinalMarks set TSStatusFlag = @TSStatusFlag, TSReasonCode = @TSReasonCode, DateLastUpdate = @TSDateLastUpdate, TSLastUpdatedBy = @TSLastUpdatedBy ")
            da.UpdateCommand.CommandText &= ", TSTransactionCategory = @TSTransactionCategory "
            da.UpdateCommand.CommandText &= "where LearnerID = @ID"

            da.UpdateCommand.Connection = dbConnection

            da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = Integer.Parse(statusFlag)
            da.UpdateCommand.Parameters.Add("@TSReasonCode", OleDbType.Integer).Value = Integer.Parse(reasonCode)
            da.UpdateCommand.Parameters.Add("@DateLastUpdate", OleDbType.Date).Value = DateTime.Now
            da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "ANA marks feedback program"
            da.UpdateCommand.Parameters.Add("@TSTransactionCategory", OleDbType.Integer).Value = 7
            da.UpdateCommand.Parameters.Add("@ID", OleDbType.Integer).Value = id

            da.Update(ds)
            da.UpdateCommand.Parameters.Clear()
            da.UpdateCommand.Dispose()
        Catch ex As Exception
            ds = dsPrevious
            da.UpdateCommand.Dispose()
            Throw
        End Try
        ' Puts the Learner_Info rows back into ds, so the caller's loop keeps indexing learner
        ' rows by learnerCtr after this method has replaced ds with mark rows.
        ds = dsPrevious
        Exit Sub

    End Sub

    Private Sub WriteToLogfile(ByVal foundLearner As String, ByVal foundFile As String, ByVal accessionNumber As String, ByVal updateLuritsNumber As Boolean, ByVal luritsNumber As String)
        ' The foundLearner text is parsed back with CBool. An entry is written only when a log
        ' stream exists and the learner was not found.
        If writestream IsNot Nothing AndAlso Not CBool(foundLearner) Then
            writestream.WriteLine("Feedback file:  " & foundFile)
            writestream.WriteLine("Learner Not Found:  " + vbCrLf &
                                  "AccessionNo:  " & accessionNumber & vbCrLf & _
                                  "LuritsNo   :  " & luritsNumber & vbCrLf)

            If updateLuritsNumber = True Then
                writestream.WriteLine("Record Updated based on AccessionNo" + vbCrLf)
            End If
        End If

    End Sub

    Private Sub UpdateGeneralInfoTable(ByVal anaEMISNumber As String)
        ' update general info table and set the flag for ANA to false so that it does not include an ANA start program.
        Dim oleDbCommand As New OleDbCommand

        Try
            ' ExecuteNonQuery needs dbConnection to be open already, since it is not opened here.
            ' Any error is ignored.
            oleDbCommand.CommandText = "update General_Info set TSIncludesANA = 0 where  EmisCode= @EmisCode"
            oleDbCommand.Parameters.Add("@EmisCode", OleDbType.VarChar).Value = If(anaEMISNumber, String.Empty)
            oleDbCommand.Connection = dbConnection
            oleDbCommand.CommandType = CommandType.Text
            oleDbCommand.ExecuteNonQuery()
        Catch ex As Exception
            oleDbCommand.Dispose()
        End Try
        oleDbCommand.Dispose()


    End Sub

#End Region

End Class
