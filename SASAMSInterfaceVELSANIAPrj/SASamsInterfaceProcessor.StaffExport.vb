' Builds one XML export of staff records for one transaction category (13 to 17), writes the
' export status back to the StaffMembers table, and sets fileName to the name the document is
' meant to be saved under. Its only method works on state shared across the partial class: the
' xmlp builder and its node fields, the ds and da data objects filled by getRows, and school
' values such as emisNumber, provinceId and schoolStatusId. The order is root element, row query,
' column check, an empty Header element, one EducatorInformation block per row, then the header
' record and the Trailer. On each early exit fileName is set to Nothing, and a root element may
' already have been added to xmlp by then.
Imports System
Imports System.Data.OleDb
Imports System.Xml

Imports TaskScheduler
Imports SASAMSInterfaceHelpers


Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' Takes the transaction category as text, picks the rows for it, and adds one record per row
    ''' under the root element. After each row's elements are added, that row is marked with flag 3,
    ''' the file name and the time, and saved at once through da. So rows saved before a later
    ''' failure stay marked even if no file is produced.
    ''' </summary>
    Private Sub createStaffInterface(ByVal transactionCategoryId As String)


        Dim created As New DateTime
        Dim createdText, dateCreated As String
        ' One timestamp is read here and reused for the file name, the header DateCreated and the
        ' TSDateLastUpdate stored on every row, so all of them agree within a run.
        created = DateTime.Now
        createdText = Format(created, "yyyyMMdd_HHmm")
        Dim currentYear As String = Format(created, "yyyy")
        dateCreated = Format(created, "yyyy-MM-dd")
        Dim idnumber As String = ""

        ' Fixed text sent as the header CreatedBy value.
        Dim createdBy As String = "SASAMSInterfaceProcessor"

        ' Set on the first pass of the row loop and checked after it; with no rows the method has
        ' already returned before the loop.
        Dim dataFoundForCurrentSchool As Boolean = False

        ' Any other category returns before anything is added to xmlp. This also means only these
        ' five values are ever joined into the SQL text below.
        If Not (transactionCategoryId = "13" Or transactionCategoryId = "14" Or transactionCategoryId = "15" Or transactionCategoryId = "16" Or transactionCategoryId = "17") Then
            fileName = Nothing
            Exit Sub
        End If

        ' Category 17 uses the same namespace as 13 but a different root element name. The chosen
        ' node is kept in rootNode, and Header, EducatorInformation and Trailer all attach to it.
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
                rootNode = xmlp.addChildOfRoot("EducatorReactivate", "xmlns", "urn:educatorreg-schema", Nothing)
        End Select

        ' Only rows whose TSStatusFlag is 2 or 3 and whose TSTransactionCategory matches the
        ' argument are taken.
        sql = "select * from StaffMembers where (TSStatusFlag = 2 or TSStatusFlag = 3) and TSTransactionCategory = " + transactionCategoryId
        ' Categories 13, 14 and 17 also require Status 'C', and 15 and 16 require Status 'A'.
        ' Every allowed category gets one of these two filters.
        Select Case transactionCategoryId
            Case "13", "14", "17"
                sql = sql + " and Status = 'C'"
            Case "15", "16"
                sql = sql + " and Status = 'A'"
        End Select

        ' getRows runs the query, and the rest of the method reads its rows through ds.Tables(0).
        getRows(sql)

        ' With no matching rows there is nothing to export, so no file name is given. The root
        ' element added above stays in xmlp.
        If ds.Tables(0).Rows.Count <= 0 Then
            fileName = Nothing
            Exit Sub
        End If

        ' Reads four status columns from the first row. If any column is missing the read throws,
        ' staffFields is set to False and the export stops before any row is changed.
        Try
            Dim columnProbe As Object = ds.Tables(0).Rows(0).Item("LuritsNumber")
            columnProbe = ds.Tables(0).Rows(0).Item("TSStatusFlag")
            columnProbe = ds.Tables(0).Rows(0).Item("TSReasonCode")
            columnProbe = ds.Tables(0).Rows(0).Item("TSTransactionCategory")
        Catch ex As Exception
            fileName = Nothing
            staffFields = False
            Exit Sub
        End Try

        ' Set only after the query returned rows and the column check passed.
        _dataFoundForExport = True

        ' The Header element is added before any EducatorInformation so it comes first in the
        ' document. Its Record child is added after the loop, once the row count and sequence
        ' number are known.
        headerNode = xmlp.addChildOfChild(rootNode, "Header", Nothing, Nothing, Nothing)

        Select Case transactionCategoryId
            Case "13", "14", "15", "16", "17"
                ' The name is built from the school number, the category and the minute stamp, for
                ' example SASAMSInterface_<emisNumber>_Tx14_<yyyyMMdd_HHmm>.xml.
                fileName = "SASAMSInterface_" + emisNumber + "_Tx" + transactionCategoryId + "_" + createdText + ".xml"
                ' If a file with that name already exists in sendingPath, the time moves forward
                ' one minute, for example _1030 becomes _1031. This is checked once only. The
                ' moved time is also the one later stored in TSDateLastUpdate.
                If My.Computer.FileSystem.FileExists(sendingPath + fileName) Then
                    created = created.AddMinutes(1)
                    createdText = Format(created, "yyyyMMdd_HHmm")
                    fileName = "SASAMSInterface_" + emisNumber + "_Tx" + transactionCategoryId + "_" + createdText + ".xml"
                End If
        End Select

        Dim rowNumber As Integer = 0
        ' When the loop ends, rowNumber equals the row count, and the trailer sends that value as
        ' NumberOfRecords.
        Do While (rowNumber < ds.Tables(0).Rows.Count)

            ' Called with the row index before any field of that row is read.
            correctStaffRow(rowNumber)

            dataFoundForCurrentSchool = True

            Select Case transactionCategoryId
                Case "13", "14", "15", "16", "17"
                    ' Each staff row gets its own EducatorInformation element under the root.
                    topLayoutNode0 = xmlp.addChildOfChild(rootNode, "EducatorInformation", Nothing, Nothing, Nothing)
            End Select

            Select Case transactionCategoryId
                Case "13", "14"
                    ' Only 13 and 14 wrap the record in EducatorBiographical. For 15, 16 and 17
                    ' the Record element goes straight under EducatorInformation.
                    topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "EducatorBiographical", Nothing, Nothing, Nothing)
            End Select

            Select Case transactionCategoryId
                Case "13", "14"
                    ' topLayoutNode1 now points to the Record element, and every later field of
                    ' this row is added under it.
                    topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Record", "type", "2", Nothing)
                Case "15", "16", "17"
                    topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "Record", "type", "2", Nothing)
            End Select

            Select Case transactionCategoryId
                Case "13", "14"
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ProvinceID", Nothing, Nothing, provinceId)
            End Select

            ' A null IDNumber is sent as an empty EducatorNumber.
            Dim dataObject As Object = ds.Tables(0).Rows(rowNumber).Item("IDNumber")
            If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                idnumber = ""
            Else
                idnumber = dataObject
            End If

            ' The order of EducatorNumber and EmisNumber differs by category: 13 and 14 put
            ' EducatorNumber first, and 15 to 17 put EmisNumber first.
            Select Case transactionCategoryId
                Case "13", "14"
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorNumber", Nothing, Nothing, idnumber)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
                    ' encryptXML is called with the element name after this row's EducatorNumber
                    ' has been added, once for each row.
                    xmlp.encryptXML("EducatorNumber", "lurits")
                Case "15", "16", "17"
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", Nothing, Nothing, emisNumber)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorNumber", Nothing, Nothing, idnumber)
                    xmlp.encryptXML("EducatorNumber", "lurits")
            End Select

            Select Case transactionCategoryId
                Case "17"
                    ' A null LuritsNumber is sent as "0", and a zero value is also turned into the
                    ' text "0". Any other value is passed on as stored.
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("LuritsNumber")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = "0"
                    Else
                        If dataObject = 0 Then
                            dataObject = "0"
                        End If
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LURITSEducatorID", Nothing, Nothing, dataObject)
            End Select


            Select Case transactionCategoryId
                Case "15", "16"

                    ' getRows replaces ds with the Mortality result, so the staff result is kept
                    ' in dsPrevious and put back after the lookup. Without that, the reads and the
                    ' update for this row would use the wrong table.
                    dsPrevious = ds

                    ' StaffID is turned into an integer and back into text, so the lookup query
                    ' gets a plain number.
                    Dim staffId As String = CInt(ds.Tables(0).Rows(rowNumber).Item("StaffID")).ToString

                    ' Sorting by Date descending puts the most recent staff entry first.
                    sql = "select * from Mortality where Linkid = " + staffId + " and Category = 'Staff' order by Date desc"
                    getRows(sql)

                    Dim mortalityRowIndex As Integer = 0

                    ' Exit Do at the end of the body means only the first (most recent) Mortality
                    ' row is used. If there are none, this row gets no ReasonLeftID or
                    ' CauseOfDeathID element.
                    Do While (mortalityRowIndex < ds.Tables(0).Rows.Count)

                        dataObject = ds.Tables(0).Rows(mortalityRowIndex).Item("Incident")
                        If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                            dataObject = ""
                        End If

                        ' For category 15 the reason is always "8", whatever the Incident text is.
                        If transactionCategoryId = "15" Then
                            dataObject = "8"
                        Else
                            ' The Incident text is matched after trimming and lowercasing, so "
                            ' Death " gives "2". Text with no match, or a null, gives an empty
                            ' ReasonLeftID.
                            Select Case dataObject.ToString.Trim.ToLower
                                Case "absconded"
                                    dataObject = "1"
                                Case "death"
                                    dataObject = "2"
                                Case "dismissal"
                                    dataObject = "3"
                                Case "resignation"
                                    dataObject = "4"
                                Case "retirement"
                                    dataObject = "5"
                                Case "seconded"
                                    dataObject = "6"
                                Case "transferred"
                                    dataObject = "7"
                                Case "end of contract"
                                    dataObject = "9"
                                Case "promotion"
                                    dataObject = "10"
                                Case "substitute"
                                    dataObject = "11"
                                Case Else
                                    dataObject = ""
                            End Select
                        End If

                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ReasonLeftID", Nothing, Nothing, dataObject)

                        If transactionCategoryId = "16" Then

                            ' Only category 16 sends a cause of death, taken from the same
                            ' Mortality row.
                            dataObject = ds.Tables(0).Rows(mortalityRowIndex).Item("Mortality")
                            If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                                dataObject = ""
                            End If

                            ' Unlike Incident, this match is exact and case-sensitive, so
                            ' "illness" gives an empty CauseOfDeathID. Both "Violence and
                            ' homicide" and "Violence" map to "4".
                            Select Case dataObject
                                Case "Illness"
                                    dataObject = "1"
                                Case "Accident"
                                    dataObject = "2"
                                Case "Suicide"
                                    dataObject = "3"
                                Case "Violence and homicide", "Violence"
                                    dataObject = "4"
                                Case "Unknown"
                                    dataObject = "5"
                                Case Else
                                    dataObject = ""
                            End Select

                            nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CauseOfDeathID", Nothing, Nothing, dataObject)

                        End If


                        mortalityRowIndex = mortalityRowIndex + 1
                        Exit Do
                    Loop

                    ' Puts the staff result back into ds before LuritsNumber is read and before
                    ' the row update below.
                    ds = dsPrevious

                    ' For 15 and 16, LURITSEducatorID follows the reason elements, using the same
                    ' null and zero rule as category 17.
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("LuritsNumber")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = "0"
                    Else
                        If dataObject = 0 Then
                            dataObject = "0"
                        End If
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LURITSEducatorID", Nothing, Nothing, dataObject)

            End Select

            Select Case transactionCategoryId
                Case "13", "14"
                    ' Only 13 and 14 send the full biographical record. A null in each source
                    ' column is sent as an empty element unless a default is set below.
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("Title")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TitleID", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("FName")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    End If
                    dataObject = dataObject.ToString.Trim
                    ' The trimmed first-name field is split at its first space. For example, "A B
                    ' C" gives "A" and "B C". A field with no space sends an empty second name.
                    If dataObject.ToString.IndexOf(" ") > 0 Then
                        Dim firstNames As String = dataObject.ToString
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorFirstName", Nothing, Nothing, firstNames.Substring(0, firstNames.IndexOf(" ")))
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorSecondName", Nothing, Nothing, firstNames.Substring(firstNames.IndexOf(" ") + 1))
                    Else
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorFirstName", Nothing, Nothing, dataObject)
                        nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorSecondName", Nothing, Nothing, "")
                    End If
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("SName")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorSurname", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("PersalNumber")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersalNumber", Nothing, Nothing, dataObject)
                    ' SACENumber is added with no content for every row.
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "SACENumber", Nothing, Nothing, Nothing)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("Gender")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    End If
                    ' Gender is matched exactly; any other value, including a different case,
                    ' gives an empty GenderID.
                    Select Case dataObject
                        Case "Male"
                            dataObject = "1"
                        Case "Female"
                            dataObject = "2"
                        Case Else
                            dataObject = ""
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "GenderID", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("Race")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        ' A null Race and any unmatched Race both give "5".
                        dataObject = "5"
                    Else
                        Select Case dataObject
                            Case "African/Black"
                                dataObject = "1"
                            Case "Coloured"
                                dataObject = "2"
                            Case "Asian/Indian"
                                dataObject = "3"
                            Case "White"
                                dataObject = "4"
                            Case Else
                                dataObject = "5"
                        End Select

                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PopulationGroupID", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("BirthDate")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    Else
                        ' Slashes and hyphens are removed, so a value stored as yyyy/MM/dd or
                        ' yyyy-MM-dd is sent as yyyyMMdd.
                        dataObject = dataObject.Replace("/", "")
                        dataObject = dataObject.Replace("-", "")
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BirthDate", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("Tel1Code")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    Else
                        ' Spaces are removed first and then hyphens, so "012 - 345" becomes
                        ' "012345".
                        dataObject = dataObject.ToString.Trim.Replace(" ", "")
                        dataObject = dataObject.ToString.Trim.Replace("-", "")
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorTelephoneCode", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("Tel1")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    Else
                        dataObject = dataObject.ToString.Trim.Replace(" ", "")
                        dataObject = dataObject.ToString.Trim.Replace("-", "")
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorTelephone", Nothing, Nothing, dataObject)

                    ' Tel2 is read twice and split after it is cleaned: its first three characters
                    ' go to EducatorCellphoneCode. For example, "082 123-4567" becomes
                    ' "0821234567", which gives the code "082".
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("Tel2")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    Else
                        dataObject = dataObject.ToString.Trim.Replace(" ", "")
                        dataObject = dataObject.ToString.Trim.Replace("-", "")
                        ' A cleaned number shorter than three characters gives an empty code.
                        If dataObject.ToString.Length >= 3 Then
                            dataObject = dataObject.ToString.Substring(0, 3)
                        Else
                            dataObject = ""
                        End If
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorCellphoneCode", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("Tel2")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    Else
                        dataObject = dataObject.ToString.Trim.Replace(" ", "")
                        dataObject = dataObject.ToString.Trim.Replace("-", "")
                        ' The part after the first three characters becomes EducatorCellphone, so
                        ' "0821234567" gives "1234567". A number of three or fewer characters
                        ' gives an empty value.
                        If dataObject.ToString.Length > 3 Then
                            dataObject = dataObject.ToString.Substring(3)
                        Else
                            dataObject = ""
                        End If
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EducatorCellphone", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("HomeLanguage")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    End If
                    ' Languages are matched exactly. A null or any unlisted value falls through to
                    ' "13", the same code used for "Other".
                    Select Case dataObject
                        Case "Afrikaans"
                            dataObject = "1"
                        Case "English"
                            dataObject = "2"
                        Case "IsiNdebele"
                            dataObject = "3"
                        Case "SePedi"
                            dataObject = "4"
                        Case "SiSwati"
                            dataObject = "5"
                        Case "XiTsonga"
                            dataObject = "6"
                        Case "TshiVenda"
                            dataObject = "7"
                        Case "SeTswana"
                            dataObject = "8"
                        Case "IsiXhosa"
                            dataObject = "9"
                        Case "IsiZulu"
                            dataObject = "10"
                        Case "SeSotho"
                            dataObject = "11"
                        Case "Sign Language"
                            dataObject = "12"
                        Case "Other"
                            dataObject = "13"
                        Case Else
                            dataObject = "13"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HomeLanguageID", Nothing, Nothing, dataObject)
                    ' DisabilityStatusID is always sent as "7".
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DisabilityStatusID", Nothing, Nothing, "7")
                    ' dataObject is set to an empty string just before the check, so
                    ' OtherDisability is always empty.
                    dataObject = ""
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherDisability", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("DateJoined")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    Else
                        ' DateJoined is turned into text and its slashes and hyphens are removed,
                        ' the same way as BirthDate, before it is sent as DateRegistered.
                        dataObject = dataObject.ToString.Replace("/", "")
                        dataObject = dataObject.Replace("-", "")
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DateRegistered", Nothing, Nothing, dataObject)
                    ' PostLevelID and YearsExperience are fixed values, the same for every row.
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PostLevelID", Nothing, Nothing, "6")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "YearsExperience", Nothing, Nothing, "0")
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("PersonnelCategory")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    End If
                    ' The match ignores case and surrounding spaces. A value with no match is sent
                    ' unchanged as the original text, and a null is sent as an empty string.
                    Select Case dataObject.ToString.Trim.ToLower
                        Case "admin staff"
                            dataObject = "8"
                        Case "food nutrition staff"
                            dataObject = "9"
                        Case "hostel staff"
                            dataObject = "10"
                        Case "practitioner"
                            dataObject = "11"
                        Case "professional non-teaching staff"
                            dataObject = "12"
                        Case "support staff"
                            dataObject = "13"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ActualPositionID", Nothing, Nothing, dataObject)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ActingPositionID", Nothing, Nothing, "")
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("EmployType")
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = ""
                    End If
                    ' There is no Case Else here, so an EmployType other than the three listed is
                    ' sent as its original text.
                    Select Case dataObject
                        Case "Permanent"
                            dataObject = "1"
                        Case "Temporary"
                            dataObject = "2"
                        Case "Substitute"
                            dataObject = "3"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "NatureAppointmentID", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("Remuneration")
                    ' A null Remuneration becomes "4". That value matches no case below and is
                    ' sent as is, and unmatched text is also passed through unchanged.
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = "4"
                    End If

                    Select Case dataObject.ToString.Trim.ToLower
                        Case "paid by state"
                            dataObject = "1"
                        Case "paid by sgb"
                            dataObject = "2"
                        Case "both state and sgb"
                            dataObject = "3"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "RemunerationID", Nothing, Nothing, dataObject)
                    dataObject = ds.Tables(0).Rows(rowNumber).Item("Time")
                    ' A null Time becomes "1", the same code as "Fulltime". Any other unmatched
                    ' value is sent as its original text.
                    If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                        dataObject = "1"
                    End If
                    Select Case dataObject
                        Case "Fulltime"
                            dataObject = "1"
                        Case "Part-time"
                            dataObject = "2"
                    End Select
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DurationID", Nothing, Nothing, dataObject)
                    ' These four elements carry fixed values for every row, and TeachingLevelID2
                    ' is always empty.
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TeachingLevelID1", Nothing, Nothing, "94")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TeachingLevelID2", Nothing, Nothing, "")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "QualificationID", Nothing, Nothing, "94")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "REQVQualificationID", Nothing, Nothing, "94")
                    ' A registration (13) always sends LURITSEducatorID "0". Category 14 reads
                    ' LuritsNumber with the same null and zero rule used elsewhere.
                    If Not transactionCategoryId.Equals("13") Then
                        dataObject = ds.Tables(0).Rows(rowNumber).Item("LuritsNumber")
                        If dataObject Is Nothing Or dataObject Is DBNull.Value Then
                            dataObject = "0"
                        Else
                            If dataObject = 0 Then
                                dataObject = "0"
                            End If
                        End If
                    Else
                        dataObject = "0"
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LURITSEducatorID", Nothing, Nothing, dataObject)

            End Select

            'Update records
            ds.Tables(0).Rows(rowNumber).Item("TSSentFileName") = fileName
            ' The row's status columns are also set in the DataSet itself, so that da.Update sees
            ' this row as modified and sends it.
            ds.Tables(0).Rows(rowNumber).Item("TSStatusFlag") = "3"
            ds.Tables(0).Rows(rowNumber).Item("TSDateLastUpdate") = created
            ds.Tables(0).Rows(rowNumber).Item("TSLastUpdatedBy") = "Educator Maintenance"
            ' A new command is built for each row. OleDb matches parameters by position, not by
            ' name, so the Add calls below must stay in the same order as the placeholders in this
            ' SQL.
            da.UpdateCommand = New OleDbCommand("update StaffMembers set TSSentFileName = @fileName, TSStatusFlag = @TSStatusFlag, TSDateLastUpdate = @TSDateLastUpdate, TSLastUpdatedBy = @TSLastUpdatedBy where StaffID = @ID")
            dataObject = ds.Tables(0).Rows(rowNumber).Item("StaffID")
            da.UpdateCommand.Connection = dbConnection
            da.UpdateCommand.Parameters.Add("@fileName", OleDbType.VarChar).Value = fileName
            da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = "3"
            da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = created
            da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "Educator Maintenance"
            da.UpdateCommand.Parameters.Add("@ID", OleDbType.Integer).Value = dataObject
            ' The parameters hold fixed values instead of source columns, so each modified row in
            ' ds is written with this row's values. Rows written in earlier passes are already
            ' accepted by the previous Update, which leaves this row as the only changed one.
            da.Update(ds)
            ' The parameters are cleared and the command is disposed because the next row builds
            ' its own command.
            da.UpdateCommand.Parameters.Clear()
            da.UpdateCommand.Dispose()

            rowNumber = rowNumber + 1
        Loop

        ' The flag is set on any pass of the loop, so this exit is reached only if the loop made
        ' no pass at all.
        If Not dataFoundForCurrentSchool Then
            fileName = Nothing
            Exit Sub
        End If

        ' The header record is added last but lands in the Header element created before the rows,
        ' so it still comes first in the document.
        topHeaderNode = xmlp.addChildOfChild(headerNode, "Record", "type", "1", Nothing)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "Filename", Nothing, Nothing, fileName)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "ProvinceID", Nothing, Nothing, provinceId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "EmisNumber", Nothing, Nothing, emisNumber)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "StatusID", Nothing, Nothing, schoolStatusId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "TransactionCategoryID", Nothing, Nothing, transactionCategoryId)
        ' getSequenceNumber is given the category and must run before sequenceNumber is read on
        ' the next line.
        getSequenceNumber(transactionCategoryId)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "SequenceNumber", Nothing, Nothing, sequenceNumber)
        ' dateCreated was formatted before any one-minute move of the file name time, so it keeps
        ' the first date read.
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "DateCreated", Nothing, Nothing, dateCreated)
        nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "CreatedBy", Nothing, Nothing, createdBy)
        ' The Trailer is added after all EducatorInformation elements, so it comes last under the
        ' root. It repeats the final file name.
        trailerNode = xmlp.addChildOfChild(rootNode, "Trailer", Nothing, Nothing, Nothing)
        topTrailerNode = xmlp.addChildOfChild(trailerNode, "Record", "type", "9", Nothing)
        nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "FileName", Nothing, Nothing, fileName)
        Select Case transactionCategoryId
            Case "13", "14", "15", "16", "17"
                ' rowNumber here is the number of rows processed, which equals the number of
                ' EducatorInformation elements written.
                Dim recs As String = rowNumber.ToString
                nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "NumberOfRecords", Nothing, Nothing, recs)
        End Select

    End Sub

End Class
