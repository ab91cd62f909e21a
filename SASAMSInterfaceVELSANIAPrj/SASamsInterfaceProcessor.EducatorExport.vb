' Exports educator records for one transaction category (13 to 17) as an XML interface file and
' marks each exported row as sent. createEducatorInterface picks a root element for the category
' and loads the matching Educators rows through getRows into the shared ds. For each row it
' appends an EducatorInformation record through xmlp, turning text columns into numeric codes;
' categories 15 and 16 also read the newest Mortality row for the leaving reason. Each row's
' tracking columns are written back through da as it is exported, and a header with file name and
' sequence number plus a trailer with the record count come last. The shared fileName field ends
' holding the generated name, or Nothing whenever no file is produced.
Imports System.Data.OleDb


Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Works through the class-level fields sql, ds, da, fileName, xmlp and the node fields, so it
    ''' needs getRows, dbConnection, emisNumber, provinceId and schoolStatusId ready before it runs.
    ''' Every early exit sets fileName to Nothing, so a caller can tell from fileName alone whether
    ''' this call produced a file.
    ''' </summary>
    Private Sub createEducatorInterface(ByVal transactionCategoryId As String)
        Dim temp As Object
        Dim firstNames As String
        Dim rowCount As Integer
        Dim nowDate As DateTime = DateTime.Now
        ' Minute-resolution stamp that goes into the file name, so two exports of the same
        ' category within one minute get the same name.
        Dim nowDateString As String = Format(DateTime.Now(), "yyyyMMdd_HHmm")
        Dim financialYear As String = Format(DateTime.Now(), "yyyy")
        Dim dateCreated As String = Format(DateTime.Now(), "yyyy-MM-dd")
        Dim educatorNumber As String = ""
        Dim numberOfRecords As String
        Dim educatorId As String
        Dim reqvPrefix As String
        Dim createdBy As String = "SASAMSInterfaceProcessor"
        Dim dataFoundForExport As Boolean = False

        ' Only categories 13 to 17 are handled; anything else returns before any XML is built.
        ' This guard also limits transactionCategoryId to these five literal strings before it is
        ' concatenated into the SQL below.
        If transactionCategoryId <> "13" And transactionCategoryId <> "14" And transactionCategoryId <> "15" And transactionCategoryId <> "16" And transactionCategoryId <> "17" Then
            fileName = Nothing
            Return
        End If

        Select Case transactionCategoryId
            Case "13"
                rootNode = xmlp.addChildOfRoot("EducatorRegistration", "xmlns", "urn:educatorreg-schema", Nothing)
            Case "14"
                rootNode = xmlp.addChildOfRoot("EducatorMaintenance", "xmlns", "urn:educatormaint-schema", Nothing)
            Case "15"
                rootNode = xmlp.addChildOfRoot("EducatorDelete", "xmlns", "urn:educatordel-schema", Nothing)
            Case "16"
                rootNode = xmlp.addChildOfRoot("EducatorLeaving", "xmlns", "urn:educatorleave-schema", Nothing)
            Case "17"
                ' Reactivation gets its own root element but shares the registration namespace
                ' used by category 13.
                rootNode = xmlp.addChildOfRoot("EducatorReactivate", "xmlns", "urn:educatorreg-schema", Nothing)
        End Select

        ' Picks up rows with TSStatusFlag 2 or 3; the loop sets each exported row to 3, so rows
        ' already sent stay eligible for this query on later runs.
        sql = "select * from Educators where (TSStatusFlag = 2 or TSStatusFlag = 3) and TSTransactionCategory = " & transactionCategoryId
        ' Registrations, maintenance and reactivations (13, 14, 17) take educators with Status
        ' 'C'; deletes and leavings (15, 16) take Status 'A'.
        Select Case transactionCategoryId
            Case "13", "14", "17"
                sql = sql & " and Status = 'C'"
            Case "15", "16"
                sql = sql & " and Status = 'A'"
            Case Else

        End Select
        ' getRows leaves the result in the shared ds, which the rest of the method reads as the
        ' Educators rows until the Mortality lookup swaps it out.
        getRows(sql)

        If ds.Tables(0).Rows.Count <= 0 Then
            fileName = Nothing
            Return
        Else
            ' Sets the class field _dataFoundForExport; the local dataFoundForExport checked after
            ' the loop is a separate variable.
            _dataFoundForExport = True
        End If

        ' The Header element is created before any EducatorInformation element, but its Record is
        ' filled in only after the loop, once the sequence number is fetched.
        headerNode = xmlp.addChildOfChild(rootNode, "Header", Nothing, Nothing, Nothing)

        Select Case transactionCategoryId
            Case "13", "14", "15", "16", "17"
                ' Name pattern is SASAMSInterface_, the EMIS number, Tx plus the category, then
                ' the yyyyMMdd_HHmm stamp, e.g. Tx14 for a maintenance file.
                fileName = "SASAMSInterface_" & emisNumber & "_Tx" & transactionCategoryId & "_" & nowDateString & ".xml"
        End Select


        rowCount = 0
        ' rowCount doubles as the loop index and, after the loop, as the NumberOfRecords value
        ' written into the trailer.
        While rowCount < ds.Tables(0).Rows.Count
            correctEducatorRow(rowCount)

            dataFoundForExport = True

            Select Case transactionCategoryId
                Case "13", "14", "15", "16", "17"
                    topLayoutNode0 = xmlp.addChildOfChild(rootNode, "EducatorInformation", Nothing, Nothing, Nothing)
            End Select

            Select Case transactionCategoryId
                Case "13", "14"
                    topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "EducatorBiographical", Nothing, Nothing, Nothing)
            End Select

            Select Case transactionCategoryId
                Case "13", "14"
                    ' For 13 and 14 the Record sits under EducatorBiographical; for 15, 16 and 17
                    ' it hangs directly under EducatorInformation. topLayoutNode1 is reassigned to
                    ' the Record, so every later field for this row is added inside it.
                    topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Record", "type", "2", Nothing)
                Case "15", "16", "17"
                    topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "Record", "type", "2", Nothing)
            End Select


            Select Case transactionCategoryId
                Case "13", "14"
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ProvinceID", Nothing, Nothing, provinceId)
            End Select

            ' A null or missing IDNumber is sent as an empty EducatorNumber rather than skipping
            ' the element.
            temp = ds.Tables(0).Rows(rowCount)("IDNumber")
            If temp Is Nothing Or temp Is DBNull.Value Then
                educatorNumber = ""
            Else
                educatorNumber = temp
            End If

            ' The two groups write EmisNumber and EducatorNumber in opposite orders, and each
            ' calls encryptXML only after the EducatorNumber element for this row exists.
            Select Case transactionCategoryId
                Case "13", "14"
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorNumber", Nothing, Nothing, educatorNumber)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
                    xmlp.encryptXML("EducatorNumber", "lurits")
                Case "15", "16", "17"
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorNumber", Nothing, Nothing, educatorNumber)
                    xmlp.encryptXML("EducatorNumber", "lurits")
            End Select

            ' A null LuritsNumber and a numeric zero both become the string "0"; any other value
            ' is passed through unchanged.
            Select Case transactionCategoryId
                Case "17"
                    temp = ds.Tables(0).Rows(rowCount)("LuritsNumber")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = "0"
                    ElseIf temp = 0 Then
                        temp = "0"
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LURITSEducatorID", Nothing, Nothing, temp)
            End Select

            Select Case transactionCategoryId
                Case "15", "16"
                    ' getRows below puts the Mortality result into ds, so the Educators result is
                    ' held in dsPrevious and restored afterwards; without the restore, the
                    ' LuritsNumber read and the row update at the end of the loop would work on
                    ' Mortality rows.
                    dsPrevious = ds
                    educatorId = ds.Tables(0).Rows(rowCount)("EdID")
                    ' Sorting by Date descending makes row 0 the most recent Mortality entry for
                    ' this educator.
                    sql = "select * from Mortality where Linkid = " & educatorId & " and Category = 'Educators' order by Date desc"
                    getRows(sql)
                    Dim i As Integer = 0
                    ' An If, not a loop, so only the newest entry is used. With no Mortality row
                    ' at all, neither ReasonLeftID nor CauseOfDeathID is written for this
                    ' educator.
                    If i < ds.Tables(0).Rows.Count Then
                        temp = ds.Tables(0).Rows(i)("Incident")
                        If temp Is Nothing Or temp Is DBNull.Value Then
                            temp = ""
                        End If
                        ' Deletes (15) always send reason 8, whatever the Incident text says.
                        ' Leavings (16) map the Incident text after trimming and lower-casing, so
                        ' " Death " gives "death" and then "2"; unlisted text sends an empty
                        ' ReasonLeftID.
                        If transactionCategoryId = "15" Then
                            temp = "8"
                        Else
                            Select Case temp.ToString().Trim().ToLower()
                                Case "absconded"
                                    temp = "1"
                                Case "death"
                                    temp = "2"
                                Case "dismissal"
                                    temp = "3"
                                Case "resignation"
                                    temp = "4"
                                Case "retirement"
                                    temp = "5"
                                Case "seconded"
                                    temp = "6"
                                Case "transferred"
                                    temp = "7"
                                Case "end of contract"
                                    temp = "9"
                                Case "promotion"
                                    temp = "10"
                                Case "substitute"
                                    temp = "11"
                                Case Else
                                    temp = ""
                            End Select
                        End If
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ReasonLeftID", Nothing, Nothing, temp)

                        If transactionCategoryId = "16" Then
                            temp = ds.Tables(0).Rows(i)("Mortality")
                            If temp Is Nothing Or temp Is DBNull.Value Then
                                temp = ""
                            End If

                            ' Unlike the Incident match above, this match is exact and
                            ' case-sensitive, so "illness" falls to Case Else and sends an empty
                            ' CauseOfDeathID.
                            Select Case temp
                                Case "Illness"
                                    temp = "1"
                                Case "Accident"
                                    temp = "2"
                                Case "Suicide"
                                    temp = "3"
                                Case "Violence and homicide", "Violence"
                                    temp = "4"
                                Case "Unknown"
                                    temp = "5"
                                Case Else
                                    temp = ""
                            End Select


                            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CauseOfDeathID", Nothing, Nothing, temp)

                        End If
                    End If

                    ' Puts the Educators result back into ds, so rowCount again indexes an
                    ' Educators row.
                    ds = dsPrevious
                    temp = ds.Tables(0).Rows(rowCount)("LuritsNumber")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = "0"
                    ElseIf temp = 0 Then
                        temp = "0"
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LURITSEducatorID", Nothing, Nothing, temp)
            End Select

            Select Case transactionCategoryId
                Case "13", "14"
                    temp = ds.Tables(0).Rows(rowCount)("Title")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TitleID", Nothing, Nothing, temp)

                    temp = ds.Tables(0).Rows(rowCount)("FName")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    temp = temp.ToString().Trim()
                    ' After trimming, the name is split at its first space, so "Anna Marie Louise"
                    ' sends "Anna" and "Marie Louise".
                    ' A single word sends an empty second name.
                    If temp.ToString().IndexOf(" ") > 0 Then
                        firstNames = temp.ToString()
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorFirstName", Nothing, Nothing, firstNames.Substring(0, firstNames.IndexOf(" ")))
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorSecondName", Nothing, Nothing, firstNames.Substring(firstNames.IndexOf(" ") + 1))
                    Else
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorFirstName", Nothing, Nothing, temp)
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorSecondName", Nothing, Nothing, "")
                    End If

                    temp = ds.Tables(0).Rows(rowCount)("SName")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorSurname", Nothing, Nothing, temp)

                    temp = ds.Tables(0).Rows(rowCount)("PersalNumber")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersalNumber", Nothing, Nothing, temp)

                    temp = ds.Tables(0).Rows(rowCount)("DepCode")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If

                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SACENumber", Nothing, Nothing, temp)

                    ' Only the exact strings "Male" and "Female" are coded; anything else,
                    ' including null, sends an empty GenderID.
                    temp = ds.Tables(0).Rows(rowCount)("Gender")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Male"
                            temp = "1"
                        Case "Female"
                            temp = "2"
                        Case Else
                            temp = ""
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "GenderID", Nothing, Nothing, temp)

                    ' Null and unrecognised values both end up as population group 5.
                    temp = ds.Tables(0).Rows(rowCount)("Race")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = "5"
                    Else
                        Select Case temp
                            Case "African/Black"
                                temp = "1"
                            Case "Coloured"
                                temp = "2"
                            Case "Asian/Indian"
                                temp = "3"
                            Case "White"
                                temp = "4"
                            Case Else
                                temp = "5"
                        End Select
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PopulationGroupID", Nothing, Nothing, temp)

                    ' Separators are removed, so "1980/05/17" or "1980-05-17" is sent as
                    ' "19800517"; the value is used in whatever field order the database stores
                    ' it.
                    temp = ds.Tables(0).Rows(rowCount)("BirthDate")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    Else
                        temp = temp.Replace("/", "")
                        temp = temp.Replace("-", "")
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BirthDate", Nothing, Nothing, temp)

                    ' Spaces and dashes are stripped, so "012 345-6789" becomes "0123456789".
                    temp = ds.Tables(0).Rows(rowCount)("Tel1Code")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    Else
                        temp = temp.ToString().Trim().Replace(" ", "")
                        temp = temp.ToString().Trim().Replace("-", "")
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorTelephoneCode", Nothing, Nothing, temp)

                    temp = ds.Tables(0).Rows(rowCount)("Tel1")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    Else
                        temp = temp.ToString().Trim().Replace(" ", "")
                        temp = temp.ToString().Trim().Replace("-", "")
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorTelephone", Nothing, Nothing, temp)

                    ' The cellphone code is the first three characters after spaces and dashes are
                    ' removed: "082 123-4567" becomes "0821234567" and the code is "082". A value
                    ' shorter than three characters is sent whole as the code.
                    temp = ds.Tables(0).Rows(rowCount)("Tel2")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    Else
                        temp = temp.ToString().Trim().Replace(" ", "")
                        temp = temp.ToString().Trim().Replace("-", "")
                        If temp.ToString().Length >= 3 Then
                            temp = temp.ToString().Substring(0, 3)
                        End If
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorCellphoneCode", Nothing, Nothing, temp)

                    ' The cellphone number is everything after the first three characters, so
                    ' "0821234567" gives "1234567". With three characters or fewer nothing is cut,
                    ' so "082" is sent as both code and number.
                    temp = ds.Tables(0).Rows(rowCount)("Tel2")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    Else
                        temp = temp.ToString().Trim().Replace(" ", "")
                        temp = temp.ToString().Trim().Replace("-", "")
                        If temp.ToString().Length > 3 Then
                            temp = temp.ToString().Substring(3)
                        End If
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorCellphone", Nothing, Nothing, temp)

                    ' Matching is exact and case-sensitive; unlisted values and null both fall to
                    ' code 13, the same as "Other".
                    temp = ds.Tables(0).Rows(rowCount)("HomeLanguage")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Afrikaans"
                            temp = "1"
                        Case "English"
                            temp = "2"
                        Case "IsiNdebele"
                            temp = "3"
                        Case "SePedi"
                            temp = "4"
                        Case "SiSwati"
                            temp = "5"
                        Case "XiTsonga"
                            temp = "6"
                        Case "TshiVenda"
                            temp = "7"
                        Case "SeTswana"
                            temp = "8"
                        Case "IsiXhosa"
                            temp = "9"
                        Case "IsiZulu"
                            temp = "10"
                        Case "SeSotho"
                            temp = "11"
                        Case "Sign Language"
                            temp = "12"
                        Case "Other"
                            temp = "13"
                        Case Else
                            temp = "13"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HomeLanguageID", Nothing, Nothing, temp)

                    ' Null is first set to the literal "7", which then falls to Case Else and
                    ' stays "7", the same code as "None".
                    temp = ds.Tables(0).Rows(rowCount)("DisabilityStatus")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = "7"
                    End If
                    Select Case temp
                        Case "Sight"
                            temp = "1"
                        Case "Hearing"
                            temp = "2"
                        Case "Physical"
                            temp = "3"
                        Case "Multiple"
                            temp = "4"
                        Case "Epilepsy"
                            temp = "5"
                        Case "Other"
                            temp = "6"
                        Case "None"
                            temp = "7"
                        Case Else
                            temp = "7"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DisabilityStatusID", Nothing, Nothing, temp)

                    ' temp is set to an empty string here, so OtherDisability is always written as
                    ' an empty element.
                    temp = ""
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherDisability", Nothing, Nothing, temp)

                    temp = ds.Tables(0).Rows(rowCount)("DateJoined")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    Else
                        temp = temp.ToString().Replace("/", "")
                        temp = temp.Replace("-", "")
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DateRegistered", Nothing, Nothing, temp)

                    ' Post level text must be a two-digit string: "05" is sent as 4, the same as
                    ' "04", while "5" or any other value sends an empty PostLevelID.
                    temp = ds.Tables(0).Rows(rowCount)("PostLevel")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "01"
                            temp = "1"
                        Case "02"
                            temp = "2"
                        Case "03"
                            temp = "3"
                        Case "04"
                            temp = "4"
                        Case "05"
                            temp = "4"
                        Case Else
                            temp = ""
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PostLevelID", Nothing, Nothing, temp)

                    temp = ds.Tables(0).Rows(rowCount)("YearsExperience")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    Else
                        temp = temp.ToString()
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "YearsExperience", Nothing, Nothing, temp)

                    ' Actual and acting positions share one mapping; null and unlisted titles both
                    ' become 7, the same as "Other".
                    temp = ds.Tables(0).Rows(rowCount)("Actual")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Principal"
                            temp = "1"
                        Case "Deputy Principal"
                            temp = "2"
                        Case "HOD"
                            temp = "3"
                        Case "Educator"
                            temp = "4"
                        Case "SNE Educator"
                            temp = "5"
                        Case "Remedial Educator"
                            temp = "6"
                        Case "Other"
                            temp = "7"
                        Case Else
                            temp = "7"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ActualPositionID", Nothing, Nothing, temp)

                    temp = ds.Tables(0).Rows(rowCount)("Acting")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Principal"
                            temp = "1"
                        Case "Deputy Principal"
                            temp = "2"
                        Case "HOD"
                            temp = "3"
                        Case "Educator"
                            temp = "4"
                        Case "SNE Educator"
                            temp = "5"
                        Case "Remedial Educator"
                            temp = "6"
                        Case "Other"
                            temp = "7"
                        Case Else
                            temp = "7"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ActingPositionID", Nothing, Nothing, temp)

                    ' The column name NatureofApointment is read exactly as spelled; unlisted
                    ' values and null send an empty NatureAppointmentID.
                    temp = ds.Tables(0).Rows(rowCount)("NatureofApointment")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Permanent"
                            temp = "1"
                        Case "Temporary"
                            temp = "2"
                        Case "Substitute"
                            temp = "3"
                        Case Else
                            temp = ""
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NatureAppointmentID", Nothing, Nothing, temp)

                    ' Null and any unlisted remuneration text both send code 4.
                    temp = ds.Tables(0).Rows(rowCount)("Remuneration")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = "4"
                    End If
                    Select Case temp
                        Case "Paid by State"
                            temp = "1"
                        Case "Paid by SGB"
                            temp = "2"
                        Case "Paid by R3"
                            temp = "3"
                        Case Else
                            temp = "4"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "RemunerationID", Nothing, Nothing, temp)

                    ' Null and any value other than "Part-time" count as full time, code 1.
                    temp = ds.Tables(0).Rows(rowCount)("Time")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = "1"
                    End If
                    Select Case temp
                        Case "Fulltime"
                            temp = "1"
                        Case "Part-time"
                            temp = "2"
                        Case Else
                            temp = "1"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DurationID", Nothing, Nothing, temp)

                    ' The six phase columns are checked in a fixed order, PreGradeR to LSEN, and
                    ' the first two marked "Yes" fill level 1 and level 2 with codes 1 to 6.
                    ' GradeR and Secondary set to "Yes" send 2 and 5; GradeR, Primary and
                    ' Secondary all "Yes" send 2 and 3, and the third is dropped.
                    Dim tempLevel1 As String = ""
                    Dim tempLevel2 As String = ""

                    temp = ds.Tables(0).Rows(rowCount)("PreGradeR")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Yes"
                            If tempLevel1 = "" Then
                                tempLevel1 = "1"
                            ElseIf tempLevel2 = "" Then
                                tempLevel2 = "1"
                            End If
                    End Select

                    temp = ds.Tables(0).Rows(rowCount)("GradeR")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Yes"
                            If tempLevel1 = "" Then
                                tempLevel1 = "2"
                            ElseIf tempLevel2 = "" Then
                                tempLevel2 = "2"
                            End If
                    End Select

                    temp = ds.Tables(0).Rows(rowCount)("Primary")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Yes"
                            If tempLevel1 = "" Then
                                tempLevel1 = "3"
                            ElseIf tempLevel2 = "" Then
                                tempLevel2 = "3"
                            End If
                    End Select

                    temp = ds.Tables(0).Rows(rowCount)("Intermediate")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Yes"
                            If tempLevel1 = "" Then
                                tempLevel1 = "4"
                            ElseIf tempLevel2 = "" Then
                                tempLevel2 = "4"
                            End If
                    End Select

                    temp = ds.Tables(0).Rows(rowCount)("Secondary")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Yes"
                            If tempLevel1 = "" Then
                                tempLevel1 = "5"
                            ElseIf tempLevel2 = "" Then
                                tempLevel2 = "5"
                            End If
                    End Select

                    temp = ds.Tables(0).Rows(rowCount)("LSEN")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp
                        Case "Yes"
                            If tempLevel1 = "" Then
                                tempLevel1 = "6"
                            ElseIf tempLevel2 = "" Then
                                tempLevel2 = "6"
                            End If
                    End Select

                    ' Unfilled slots become 7: one "Yes" in Primary gives 3 and 7, and no "Yes" at
                    ' all gives 7 and 7.
                    If tempLevel1 = "" Then
                        tempLevel1 = "7"
                    End If
                    If tempLevel2 = "" Then
                        tempLevel2 = "7"
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TeachingLevelID1", Nothing, Nothing, tempLevel1)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TeachingLevelID2", Nothing, Nothing, tempLevel2)

                    ' Matched after trimming and lower-casing, so "Academic Degree " gives 2;
                    ' unlisted text sends an empty QualificationID.
                    temp = ds.Tables(0).Rows(rowCount)("QualificationType")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        temp = ""
                    End If
                    Select Case temp.ToString().Trim().ToLower()
                        Case "professional diploma/certificate"
                            temp = "1"
                        Case "academic degree"
                            temp = "2"
                        Case "professional degree"
                            temp = "3"
                        Case "technical diploma/certificate"
                            temp = "4"
                        Case "professional teaching qualification"
                            temp = "5"
                        Case "post-professional teaching qualification"
                            temp = "6"
                        Case "first academic qualification"
                            temp = "7"
                        Case "post-graduate academic qualification"
                            temp = "8"
                        Case Else
                            temp = ""
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "QualificationID", Nothing, Nothing, temp)

                    ' Only the first seven characters of the trimmed, lower-cased qualification
                    ' are compared, so "REQV 13 (M+3)" becomes "reqv 13".
                    temp = ds.Tables(0).Rows(rowCount)("Qualification")
                    If temp Is Nothing Or temp Is DBNull.Value Then
                        reqvPrefix = ""
                    Else
                        If temp = "" Then
                            reqvPrefix = ""
                        Else
                            reqvPrefix = temp.ToString().Trim().ToLower()
                            If reqvPrefix.Length > 7 Then
                                reqvPrefix = reqvPrefix.Substring(0, 7)
                            End If
                        End If
                    End If

                    ' "reqv 13" sends 13, and a qualification starting "Without" sends 99.
                    ' Anything else, including null or empty, sends 98.
                    Select Case reqvPrefix
                        Case "reqv 10"
                            temp = "10"
                        Case "reqv 11"
                            temp = "11"
                        Case "reqv 12"
                            temp = "12"
                        Case "reqv 13"
                            temp = "13"
                        Case "reqv 14"
                            temp = "14"
                        Case "reqv 15"
                            temp = "15"
                        Case "reqv 16"
                            temp = "16"
                        Case "reqv 17"
                            temp = "17"
                        Case "without"
                            temp = "99"
                        Case Else
                            temp = "98"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "REQVQualificationID", Nothing, Nothing, temp)

                    ' New registrations (13) always send LURITSEducatorID 0; maintenance (14)
                    ' sends the stored LuritsNumber, with null and zero both sent as "0".
                    If Not transactionCategoryId.Equals("13") Then
                        temp = ds.Tables(0).Rows(rowCount)("LuritsNumber")
                        If temp Is Nothing Or temp Is DBNull.Value Then
                            temp = "0"
                        ElseIf temp = 0 Then
                            temp = "0"
                        End If
                    Else
                        temp = "0"
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LURITSEducatorID", Nothing, Nothing, temp)

                    dsPrevious = ds
                    educatorId = ds.Tables(0).Rows(rowCount)("EdID")
                    ds = dsPrevious
            End Select

            ' Every row of one run gets the same file name and timestamp and moves to status flag
            ' 3.
            ds.Tables(0).Rows(rowCount)("TSSentFileName") = fileName
            ds.Tables(0).Rows(rowCount)("TSStatusFlag") = "3"
            ds.Tables(0).Rows(rowCount)("TSDateLastUpdate") = nowDate
            ds.Tables(0).Rows(rowCount)("TSLastUpdatedBy") = "Educator Maintenance"

            ' A new update command is built for each row and disposed of after use, so parameters
            ' from one row never carry over to the next.
            da.UpdateCommand = New OleDbCommand("update Educators set " & _
                                                "TSSentFileName = @fileName, " & _
                                                "TSStatusFlag = @TSStatusFlag, " & _
                                                "TSDateLastUpdate = @TSDateLastUpdate, " & _
                                                "TSLastUpdatedBy = @TSLastUpdatedBy " & _
                                                "where EdID = @ID")
            temp = ds.Tables(0).Rows(rowCount)("EdID")
            da.UpdateCommand.Connection = dbConnection
            ' OleDb binds parameters by position, not by name, so these Add calls must stay in the
            ' same order as the placeholders in the UPDATE text above.
            da.UpdateCommand.Parameters.Add("@fileName", OleDbType.VarChar).Value = fileName
            da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = "3"
            da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = nowDate
            da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "Educator Maintenance"
            da.UpdateCommand.Parameters.Add("@ID", OleDbType.Integer).Value = temp
            ' The parameter values are set directly rather than mapped to source columns, so each
            ' modified row sends these same values, keyed by this row's EdID.
            da.Update(ds)
            ' The command is disposed of each time, and the next iteration replaces
            ' da.UpdateCommand with a fresh one.
            da.UpdateCommand.Parameters.Clear()
            da.UpdateCommand.Dispose()
            rowCount += 1
        End While

        ' Make sure we have data to export
        If dataFoundForExport = False Then
            fileName = Nothing
            Return
        End If

        ' The header Record is type 1 and uses the element name "Filename", while the trailer uses
        ' "FileName"; both carry the same generated name.
        topHeaderNode = xmlp.addChildOfChild(headerNode, "Record", "type", "1", Nothing)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "Filename", Nothing, Nothing, fileName)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "ProvinceID", Nothing, Nothing, provinceId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "EmisNumber", Nothing, Nothing, emisNumber)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "StatusID", Nothing, Nothing, schoolStatusId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "TransactionCategoryID", Nothing, Nothing, transactionCategoryId)
        ' getSequenceNumber is called just before sequenceNumber is read, so the header carries
        ' the value it leaves for this category.
        getSequenceNumber(transactionCategoryId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "SequenceNumber", Nothing, Nothing, sequenceNumber)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "DateCreated", Nothing, Nothing, dateCreated)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "CreatedBy", Nothing, Nothing, createdBy)

        ' The trailer Record is type 9 and closes the file after the header and the educator
        ' records.
        trailerNode = xmlp.addChildOfChild(rootNode, "Trailer", Nothing, Nothing, Nothing)
        topTrailerNode = xmlp.addChildOfChild(trailerNode, "Record", "type", "9", Nothing)
        nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "FileName", Nothing, Nothing, fileName)

        Select Case transactionCategoryId
            Case "13", "14", "15", "16", "17"
                ' rowCount equals the number of Educators rows loaded, so four exported educators
                ' give NumberOfRecords "4".
                numberOfRecords = rowCount.ToString
                nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "NumberOfRecords", Nothing, Nothing, numberOfRecords)
            Case Else
        End Select

    End Sub

End Class
