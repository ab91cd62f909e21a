' Turns a learner's extra-mural activities into LearnerActivity XML records, and picks the root
' element of each outgoing XML document by transaction category. Activity IDs come from one of two
' places: named entries in ExtraMuralList, which AddLearnerExtraMural maps by name, or Yes/No
' columns on a row of ds.Tables(0), which LearnerActivities reads. Both paths end in
' AddLearnerActivity, which appends under topLayoutNode0 through xmlp. Two helpers query the
' database: one checks the OLE DB schema for a table named ExtraMural, and the other looks for
' marks rows for a learner and then puts the shared ds back. State is shared through the class
' members ds, dsPrevious, dbConnection, xmlp, emisNumber and the layout node fields, so
' topLayoutNode0 must be set before any activity is added.
Imports System
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Data.OleDb

Partial Public Class SASamsInterfaceProcessor

    'list of leaners with their extra murals

    'function to dertermine if their marks exist for the curent learner
    Private Function AnaMarksForCurrentLearner(rowIndex As Integer, transactionCategoryId As String) As Boolean
        ' The result is True only when the marks query for the learner returns at least one row.
        ' It starts as False, so any path that skips an assignment reports no marks.
        AnaMarksForCurrentLearner = False
        Try
            ' The shared ds is saved first because the count below is read from ds after getRows
            ' runs, and the learner rows must be back in place when this returns. ds is set back
            ' both in the Catch and after the Try.
            dsPrevious = ds
            ' rowIndex must be a valid row of the current ds.Tables(0), and that table must have
            ' an ID column. Otherwise the exception goes to the Catch and the result is False.
            Dim id = ds.Tables(0).Rows(rowIndex)("ID")
            getRows(BuildAnaMarksSelectCmd(id))

            ' Any row counts: one marks row for the learner gives True, and zero rows gives False.
            If ds.Tables(0).Rows.Count > 0 Then
                AnaMarksForCurrentLearner = True
            Else
                AnaMarksForCurrentLearner = False
            End If

        Catch ex As Exception
            ' A failed lookup is reported the same way as no marks, so a caller cannot tell an
            ' error from an empty result.
            ds = dsPrevious
            AnaMarksForCurrentLearner = False
        End Try
        ds = dsPrevious
    End Function

    'function to dertermine if the old table exist in the database
    Private Function ExtraMuralTableExists() As Boolean
        ExtraMuralTableExists = False
        Dim table As New DataTable
        Try
            ' The connection is opened only if it is not already open, but the Finally below
            ' closes it in every case. A caller that had it open finds it closed after this call.
            If dbConnection.State <> ConnectionState.Open Then
                dbConnection.Open()
            End If
            ' The fourth restriction is TABLE_TYPE, so only user tables are listed, not views or
            ' system tables.
            table = dbConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

            For Each row As DataRow In table.Rows
                ' Index 2 of an OLE DB Tables schema row is TABLE_NAME. The match ignores case, so
                ' a table called extramural also counts.
                If String.Equals(row.Item(2), "ExtraMural", StringComparison.CurrentCultureIgnoreCase) Then
                    ExtraMuralTableExists = True
                    Exit For 'the whole for loop
                End If
            Next

        Finally
            ' There is no Catch, so a failure to open the connection or read the schema reaches
            ' the caller after the connection is closed.
            dbConnection.Close()
        End Try
        Return ExtraMuralTableExists
    End Function

    'pick those that should be the newly registered for the learner and then add them to the xml
    Private Sub ExtraMuralNewLearners(learnerid As String, luritsNumber As String, yearNow As String)
        Dim extraMuralName As String
        ' Each entry in ExtraMuralList whose LearnerID matches produces its own activity record. A
        ' learner listed with three extra murals gets three records, and a repeated name gets a
        ' repeated record.
        If ExtraMuralList.Count > 0 Then
            For Each aLearnerExtraMurals As LearnerExtraMurals In ExtraMuralList
                ' Learner IDs are compared without any case-insensitive option, unlike the
                ' activity names later on, so they must be identical.
                If String.Equals(aLearnerExtraMurals.LearnerID, learnerid) Then

                    extraMuralName = aLearnerExtraMurals.ExtraMuralName
                    ' luritsNumber and yearNow are passed through unchanged. The EMIS number
                    ' written comes from the class member inside AddLearnerExtraMural, not from
                    ' this sub's arguments.
                    AddLearnerExtraMural(extraMuralName, luritsNumber, yearNow)     'add it

                End If
            Next

        End If
    End Sub


    'add them all
    Public Sub AddLearnerExtraMural(columnValue As String, luritsNumber As String, yearNow As String)

        ' Nothing or DBNull becomes an empty string, which matches no name below and so falls
        ' through to the unspecified ID 21.
        If columnValue Is Nothing Or columnValue Is DBNull.Value Then
            columnValue = ""
        End If

        ' Each name maps to a fixed ExtraCurricularActivitiesID. Matching ignores case under the
        ' current culture but not spacing or punctuation, so "SOCCER" gives 14 while "Soccer "
        ' with a trailing space gives 21.
        If String.Equals(columnValue, "Athletics", StringComparison.CurrentCultureIgnoreCase) Then
            ' emisNumber here is the class member, because this sub has no parameter of that name.
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "1")
        ElseIf String.Equals(columnValue, "Boxing", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "2")
        ElseIf String.Equals(columnValue, "Chess", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "3")
        ElseIf String.Equals(columnValue, "Cricket", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "4")
        ElseIf String.Equals(columnValue, "Dance", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "5")
        ElseIf String.Equals(columnValue, "DebatingSociety", StringComparison.CurrentCultureIgnoreCase) Then
            ' DebatingSociety gives 6 and Debating gives 48; the two names keep separate IDs.
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "6")
        ElseIf String.Equals(columnValue, "Drama", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "7")
        ElseIf String.Equals(columnValue, "DrumMajorettes", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "8")
        ElseIf String.Equals(columnValue, "Hockey", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "9")
        ElseIf String.Equals(columnValue, "Karate", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "10")
        ElseIf String.Equals(columnValue, "Music", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "11")
        ElseIf String.Equals(columnValue, "Netball", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "12")
        ElseIf String.Equals(columnValue, "Rugby", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "13")
        ElseIf String.Equals(columnValue, "Soccer", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "14")
        ElseIf String.Equals(columnValue, "Softball", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "15")
        ElseIf String.Equals(columnValue, "Swimming", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "16")
        ElseIf String.Equals(columnValue, "Tennis", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "17")
        ElseIf String.Equals(columnValue, "VisualArt", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "18")
        ElseIf String.Equals(columnValue, "Volleyball", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "19")
        ElseIf String.Equals(columnValue, "Watersports (Excluding swimming)", StringComparison.CurrentCultureIgnoreCase) Then
            ' The full name, parentheses included, must match to get 20. LearnerActivities reaches
            ' the same ID through a column called WaterSports.
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "20")
        ElseIf String.Equals(columnValue, "Angling", StringComparison.CurrentCultureIgnoreCase) Then
            ' 21 does not appear among the names because it is the fallback in the Else branch, so
            ' the numbering resumes at 22.
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "22")
        ElseIf String.Equals(columnValue, "Badminton", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "23")
        ElseIf String.Equals(columnValue, "Baseball", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "24")
        ElseIf String.Equals(columnValue, "Basketball", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "25")
        ElseIf String.Equals(columnValue, "Biathle", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "26")
        ElseIf String.Equals(columnValue, "Canoeing", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "27")
        ElseIf String.Equals(columnValue, "Corfball", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "28")
        ElseIf String.Equals(columnValue, "Cross Country Running", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "29")
        ElseIf String.Equals(columnValue, "Diving", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "30")
        ElseIf String.Equals(columnValue, "Golf", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "31")
        ElseIf String.Equals(columnValue, "Gymnastics", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "32")
        ElseIf String.Equals(columnValue, "Horseriding", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "33")
        ElseIf String.Equals(columnValue, "Indigenous Games", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "34")
        ElseIf String.Equals(columnValue, "Motorcycle", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "35")
        ElseIf String.Equals(columnValue, "Mountain Bike", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "36")
        ElseIf String.Equals(columnValue, "Rowing", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "37")
        ElseIf String.Equals(columnValue, "Showjumping", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "38")
        ElseIf String.Equals(columnValue, "Squash", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "39")
        ElseIf String.Equals(columnValue, "Surfing", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "40")
        ElseIf String.Equals(columnValue, "Target Shooting", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "41")
        ElseIf String.Equals(columnValue, "Waterpolo", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "42")
        ElseIf String.Equals(columnValue, "Wrestling", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "43")
        ElseIf String.Equals(columnValue, "Band", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "44")
        ElseIf String.Equals(columnValue, "Bridge", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "45")
        ElseIf String.Equals(columnValue, "Choir", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "46")
        ElseIf String.Equals(columnValue, "Creative Writing", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "47")
        ElseIf String.Equals(columnValue, "Debating", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "48")
        ElseIf String.Equals(columnValue, "Eco-Club", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "49")
        ElseIf String.Equals(columnValue, "Orchestra", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "50")
        ElseIf String.Equals(columnValue, "Public Speaking", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "51")
        ElseIf String.Equals(columnValue, "Reading Club", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "52")
        ElseIf String.Equals(columnValue, "Revue", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "53")
        ElseIf String.Equals(columnValue, "Science Club", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "54")
        ElseIf String.Equals(columnValue, "Spelling Competitions", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "55")
        ElseIf String.Equals(columnValue, "Vocal (Group)", StringComparison.CurrentCultureIgnoreCase) Then
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "56")
        Else
            'unspecified
            AddLearnerActivity(emisNumber, luritsNumber, yearNow, "21")

        End If

    End Sub

    ''' <summary>
    ''' Appends one LearnerActivity element under topLayoutNode0. It holds a Record with attribute
    ''' type="3" and four values in a fixed order: EmisNumber, LearnerNumber, Year, then
    ''' ExtraCurricularActivitiesID. Each call adds a new element, so nothing is merged or
    ''' deduplicated. The emisNumber parameter hides the class member of the same name.
    ''' topLayoutNode2 is reassigned first to the new LearnerActivity and then to its Record, so
    ''' after the call it points at that Record, and nextLayoutNode2 points at its
    ''' ExtraCurricularActivitiesID node.
    ''' </summary>
    Private Sub AddLearnerActivity(emisNumber As String, luritsNumber As String, yearNow As String, activityId As String)
        '<LearnerActivity>
        topLayoutNode2 = xmlp.addChildOfChild(topLayoutNode0, "LearnerActivity", Nothing, Nothing, Nothing)
        '<Record type="3">
        topLayoutNode2 = xmlp.addChildOfChild(topLayoutNode2, "Record", "type", "3", Nothing)

        '<EmisNumber>
        nextLayoutNode2 = xmlp.addChildOfChild(topLayoutNode2, "EmisNumber", Nothing, Nothing, emisNumber)
        '<LearnerNumber>
        nextLayoutNode2 = xmlp.addChildOfChild(topLayoutNode2, "LearnerNumber", Nothing, Nothing, luritsNumber)
        '<Year>2014</Year>
        nextLayoutNode2 = xmlp.addChildOfChild(topLayoutNode2, "Year", Nothing, Nothing, yearNow)
        '<ExtraCurricularActivitiesID>24</ExtraCurricularActivitiesID>  
        nextLayoutNode2 = xmlp.addChildOfChild(topLayoutNode2, "ExtraCurricularActivitiesID", Nothing, Nothing, activityId)
    End Sub

    ''' <summary>
    ''' Writes an activity record for each Yes/No column of row rowIndex1 in ds.Tables(0) whose
    ''' value is Yes in any case, emitting IDs in ascending order from 1 to 21. For a row with Chess
    ''' = Yes, Soccer = yes and the rest No, records 3 and then 14 are added.
    ''' </summary>
    Private Sub LearnerActivities(rowIndex1 As Integer, columnValue As Object, luritsNumber As String, yearNow As String)
        ' An index at or past the row count writes nothing at all.
        If rowIndex1 < ds.Tables(0).Rows.Count Then

            columnValue = ds.Tables(0).Rows(rowIndex1)("Athletics")

            ' Nothing and DBNull are skipped before the comparison, so an empty cell counts as No.
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                ' Only the text Yes counts. Values such as Y, True or 1 do not match and add no
                ' record.
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "1")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Boxing")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "2")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Chess")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "3")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Cricket")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "4")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Dance")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "5")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("DebatingSociety")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "6")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Drama")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "7")
                End If
            End If
            ' Only the DrumMajorettes read is wrapped, so a source without that column still goes
            ' on to the later columns. Any other missing column throws out of this sub, and the
            ' columns after it are not written.
            Try
                columnValue = ds.Tables(0).Rows(rowIndex1)("DrumMajorettes")
                If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                    If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                        AddLearnerActivity(emisNumber, luritsNumber, yearNow, "8")
                    End If
                End If
            Catch ex As Exception

            End Try

            columnValue = ds.Tables(0).Rows(rowIndex1)("Hockey")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "9")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Karate")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "10")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Music")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "11")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Netball")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "12")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Rugby")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "13")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Soccer")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "14")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Softball")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "15")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Swimming")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "16")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Tennis")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "17")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("VisualArt")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "18")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("Volleyball")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "19")
                End If
            End If

            columnValue = ds.Tables(0).Rows(rowIndex1)("WaterSports")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "20")
                End If
            End If

            ' An Other column set to Yes is sent as 21, the unspecified ID that
            ' AddLearnerExtraMural also uses for unknown names.
            columnValue = ds.Tables(0).Rows(rowIndex1)("Other")
            If Not columnValue Is Nothing And columnValue IsNot DBNull.Value Then
                If String.Equals(columnValue, "Yes", StringComparison.CurrentCultureIgnoreCase) Then
                    AddLearnerActivity(emisNumber, luritsNumber, yearNow, "21")
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sets rootNode from the transaction category, compared as text, so "04" or " 4" match no
    ''' case. A category outside the listed ones, such as "6", leaves rootNode unchanged.
    ''' </summary>
    Private Sub CreateRootNode(transactionCategoryId As String)
        'Root node of the xml documents created
        Select Case transactionCategoryId
            ' Each root gets a different xmlns attribute value, so the category decides both the
            ' element name and the namespace declared on it.
            Case "4" ' new learner added   
                rootNode = xmlp.addChildOfRoot("LearnerFirstTimeRegistration", "xmlns", "urn:learnerreg-schema", Nothing)

            Case "5", "7", "8", "10", "12"  'learner details change
                rootNode = xmlp.addChildOfRoot("LearnerMaintenance", "xmlns", "urn:learnermaint-schema", Nothing)

            Case "9", "11" 'learner exit
                rootNode = xmlp.addChildOfRoot("LearnerTransferOut", "xmlns", "urn:learnertrf-schema", Nothing)
        End Select

    End Sub


End Class
