' Builds the school maintenance XML feed for one school. It picks the current deployment record,
' then reads the school settings table. From the first settings row's status, the environment and
' the stored database flags, it decides whether extraction and feedback are on. When extraction is
' on, it writes one SchoolInformation record per qualifying row, then a header and a trailer. The
' work runs through shared state of the partial class: getRows loads the result of the text in sql
' into ds, xmlp builds the document under rootNode, and fields such as fileName, writestream,
' sequenceNumber and the extract and feedback flags carry results to the rest of the processor.
' Each exported row is stamped with the file name and status 3 and written back through da, so
' later runs skip it unless recovery mode is on.
Imports System.Data.OleDb
Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient
Imports System.DateTime
Imports System.Math
Partial Public Class SASamsInterfaceProcessor

    ''' <summary>
    ''' filepath is the base folder; the correction report is appended under its errors subfolder.
    ''' Results leave through shared fields rather than a return value: fileName is cleared to
    ''' Nothing on the early exits below, and the XML tree grows under rootNode in xmlp.
    ''' </summary>
    Private Sub createSchoolInterface(ByVal filepath As String)

        ' Program to prepare the xml feed to the Department of Education in respect of school information
        ' required for payment of school subsidies
        Dim columnValue As Object
        Dim otherValue As Object
        ' The clock is read once so the file name, the header DateCreated and the TSDateLastUpdate
        ' stamp on every exported row share one timestamp. File names differ only to the minute,
        ' because of the yyyyMMdd_HHmm format.
        Dim lastDateTime As DateTime = Now
        Dim fileNameDate As String = lastDateTime.ToString("yyyyMMdd_HHmm")
        Dim fileDate As String = lastDateTime.ToString("yyyy-MM-dd")
        Dim createdBy As String = "SASAMSInterfaceProcessor"
        Dim deploymentFound As Boolean
        Dim dataFound As Boolean = False
        ' Counts only rows that pass the status filter and are written as records; the trailer
        ' reports this number as NumberOfRecords.
        Dim recordCount As Integer = 0

        ' Starts True and is cleared either when the deployment table yields no row or when the
        ' chosen row has no DeploymentCode; it later only adds a warning line to the correction
        ' report.
        deploymentFound = True
        extractInterfaceFiles = False                 ' Default file processing actions is to disable file processing
        updateFeedbackFiles = False

        checkForTxSequenceReset = False               ' Default actions is to disable lt_tx0001 file sequence checking for 
        '                                              correctional processing

        'GET THE LATEST DEPLOYMENTID RECORD FROM THE LURITSDEPLOYMENTS TABLE (ADDED 2011/07/27)...
        sql = "select max(DeploymentId) from LuritsDatabaseDeployment"
        ' A max() query returns one row even on an empty table, with a null value, so the null
        ' check is what normally catches an empty table; both fallbacks select the whole table and
        ' use its first row.
        getRows(sql)
        If ds.Tables(0).Rows.Count > 0 Then
            columnValue = ds.Tables(0).Rows(0)(0)
            If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                sql = "select * from LuritsDatabaseDeployment"
            Else
                Dim deploymentId As Integer = CInt(columnValue)
                sql = "select * from LuritsDatabaseDeployment where DeploymentId = " & CStr(deploymentId)
            End If
        Else
            sql = "select * from LuritsDatabaseDeployment"
        End If
        getRows(sql)
        Dim row As Integer
        ' With no deployment row at all, processing continues with an empty code and the current
        ' time, and createDeploymentData is handed those defaults.
        If ds.Tables(0).Rows.Count <= 0 Then
            'NO DEPLOYMENT INFORMATION WAS DETECTED ON THE SA-SAMS DATABASE
            'FOR NOW ASSUME CONTINUE PROCESSING WITH DEFAULT DEPLOYMENT INFORMATION...
            deploymentFound = False
            deploymentCode = ""
            deploymentDate = DateTime.Now
            createDeploymentData(deploymentCode, deploymentDate)
        Else
            row = 0
            ' Only the first returned row is used, which is the single max-id row in the normal
            ' case or an arbitrary first row in the fallback case.
            otherValue = ds.Tables(0).Rows(row)("DeploymentCode")
            If otherValue Is Nothing Or otherValue Is System.DBNull.Value Then
                deploymentFound = False
                deploymentCode = ""
            Else
                deploymentCode = otherValue.ToString.Trim
            End If
            otherValue = ds.Tables(0).Rows(row)("DeploymentDate")
            If otherValue Is Nothing Or otherValue Is System.DBNull.Value Then
                deploymentDate = DateTime.Now
            Else
                ' A non-null DeploymentDate is assigned straight from the column object, relying
                ' on implicit conversion to DateTime; a null date falls back to the current time
                ' but, unlike a null code, does not clear deploymentFound.
                deploymentDate = otherValue
            End If
            Dim deploymentId As Integer = CInt(ds.Tables(0).Rows(row)("DeploymentId"))
            ' setDeploymentData receives the id together with the trimmed code and the date.
            setDeploymentData(deploymentId, deploymentCode, deploymentDate)
        End If

        ' The root element carries the schema namespace attribute and is created before the
        ' settings table is checked, so it exists in xmlp even on the early exit that follows.
        rootNode = xmlp.addChildOfRoot("SchoolMaintenance", "xmlns", "urn:schoolmaint-schema")

        sql = "select * from General_Info"
        getRows(sql)
        ' An empty settings table ends the run with fileName cleared and no header, records or
        ' trailer.
        If ds.Tables(0).Rows.Count <= 0 Then
            fileName = Nothing
            Exit Sub
        End If

        ' The Header element is attached to the root now, before any SchoolInformation element, so
        ' it comes first in document order even though its Record child is filled in only after
        ' the row loop.
        headerNode = xmlp.addChildOfChild(rootNode, "Header")

        ' Get the ministerial type flag
        row = 0
        ' Status, transaction category, province and EMIS code are taken from row 0 alone; they
        ' drive the flags and file name for the whole run even though the loop later walks every
        ' row.
        columnValue = ds.Tables(0).Rows(row)("TSSchoolStatus")
        If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
            columnValue = ""
        End If
        schoolStatusId = columnValue


        ' The column check and the Try both keep a missing or unreadable TSIncludesANA column from
        ' stopping the run; any failure leaves tsIncludesANA as an empty string.
        Try
            If ds.Tables(0).Columns.Contains("TSIncludesANA") Then
                columnValue = ds.Tables(0).Rows(row)("TSIncludesANA")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                tsIncludesANA = columnValue
            Else
                tsIncludesANA = ""
            End If
        Catch ex As Exception
            tsIncludesANA = ""
        End Try


        ' Extraction is switched on by status "1" or "3" in environment "s", or by "7" or "8" in
        ' environment "p". For example, status "7" in "p" turns on extraction and the sequence
        ' reset check but leaves feedback off, while status "7" in "s" turns on feedback only.
        If (schoolStatusId = "1" Or schoolStatusId = "3") And environment = "s" Then
            extractInterfaceFiles = True
        End If

        If (schoolStatusId = "7" Or schoolStatusId = "8") And environment = "p" Then
            extractInterfaceFiles = True
            checkForTxSequenceReset = True
        End If

        ' Feedback updates depend only on the status being one of the four values and the
        ' environment being "s"; the stored database flags checked further down can still switch
        ' either setting off.
        If (schoolStatusId = "1" Or schoolStatusId = "3" Or schoolStatusId = "7" Or schoolStatusId = "8") And environment = "s" Then
            updateFeedbackFiles = True
        End If

        ' Kept as text and placed into the file name, the header TransactionCategoryID and the
        ' getSequenceNumber call. The row filter in the loop separately requires a per-row
        ' category of "3".
        columnValue = ds.Tables(0).Rows(row)("TSTransactionCategory")
        If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
            columnValue = ""
        End If
        Dim transactionCategory As String
        transactionCategory = columnValue        ' Post-provisioning =2 ; Ministerial process = 3

        ' Get the provinceId from the sa-sams database
        columnValue = ds.Tables(0).Rows(row)("ProvincialDep")
        If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
            columnValue = ""
        Else
            ' Matching is on the lower-cased name, so "Gauteng" becomes "7". A spelling outside
            ' the list, such as "KwaZulu-Natal" with a hyphen, falls to Case Else and gives an
            ' empty ProvinceID.
            Select Case columnValue.ToString.ToLower
                Case "western cape"
                    columnValue = "1"
                Case "eastern cape"
                    columnValue = "2"
                Case "northern cape"
                    columnValue = "3"
                Case "free state"
                    columnValue = "4"
                Case "kwazulu natal"
                    columnValue = "5"
                Case "north west"
                    columnValue = "6"
                Case "gauteng"
                    columnValue = "7"
                Case "mpumalanga"
                    columnValue = "8"
                Case "limpopo"
                    columnValue = "9"
                Case "national"
                    columnValue = "99"
                Case Else
                    columnValue = ""
            End Select
        End If
        provinceId = columnValue

        columnValue = ds.Tables(0).Rows(row)("EmisCode")
        If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
            columnValue = ""
        End If
        ' Converted to a string and trimmed, because the EMIS number is embedded in both the file
        ' name and the report path.
        emisNumber = columnValue.ToString
        emisNumber = emisNumber.Trim

        ' A single "0" is prefixed to the category. With emisNumber "500" and category "3", the
        ' name is SASAMSInterface_500_Tx03_ followed by the yyyyMMdd_HHmm stamp and .xml; a
        ' two-digit category would give Tx0 followed by both digits.
        fileName = "SASAMSInterface_" & emisNumber & "_Tx" & "0" & transactionCategory & "_" & fileNameDate & ".xml"
        ' The report path takes a fresh clock reading through Format rather than lastDateTime, and
        ' it is opened in append mode below, so runs within the same minute add to one report
        ' file.
        correctionReportPath = filepath & "\errors\SASAMSInterface_" & emisNumber & "_Correction_Report_" &
            Format(Now(), "yyyyMMdd_HHmm") & ".txt"

        ' The comparison and flag checks right after this call read schoolDatabaseDeploymentDate,
        ' schoolDatabaseExtractionFlag and schoolDatabaseFeedbackFlag.
        getSchoolDatabaseData()
        ' When the current deployment is not newer than the one already processed, extraction is
        ' cancelled even if the status rules enabled it, and a one-off note is appended to the
        ' report.
        If deploymentDate <= schoolDatabaseDeploymentDate Then
            extractInterfaceFiles = False

            writestream = New StreamWriter(correctionReportPath, True)
            writestream.WriteLine()
            writestream.WriteLine("NO RECORDS FOR EMIS '" & emisNumber &
                "' WERE DETECTED FOR CORRECTION AS THE DATABASE WAS DEPLOYED ON " & Format(deploymentDate, "dd/MM/yyyy, HH:mm,") &
                " AND PROCESSED ON " & Format(schoolDatabaseDeploymentDate, "dd/MM/yyyy, HH:mm"))
            writestream.Close()
            ' Cleared so the feedback pass, which writes only to an open report, skips its notes.
            writestream = Nothing
        End If
        ' The stored database flags can only turn extraction or feedback off; they never turn on a
        ' setting that the status and environment rules left off.
        If schoolDatabaseExtractionFlag = False Then
            extractInterfaceFiles = False
        End If
        If schoolDatabaseFeedbackFlag = False Then
            updateFeedbackFiles = False
        End If

        ' When extraction is off, the method ends without records, header or trailer, yet fileName
        ' keeps the value built above.
        If extractInterfaceFiles = True Then

            ' Copies the deployment date into the shared field that the comparison above reads, so
            ' within this processor it now matches the deployment being extracted.
            schoolDatabaseDeploymentDate = deploymentDate

            ' Opened in append mode and deliberately not closed in this method, on either the
            ' normal path or the no-data exit. The writer stays in writestream for the feedback
            ' pass.
            writestream = New StreamWriter(correctionReportPath, True)
            writestream.WriteLine()
            writestream.WriteLine("CORRECTION REPORT FOR SCHOOL RECORDS ON EMIS " & emisNumber &
                " AS AT " & Format(DateTime.Now, "yyyy/MM/dd HH:mm"))
            writestream.WriteLine()
            ' Appears only when the deployment table had no row or the chosen row had no code;
            ' processing still goes on with the defaults set earlier.
            If deploymentFound = False Then
                writestream.WriteLine("WARNING FOR SA-SAMS Missing LURITS deployment information on SA-SAMS database:  Assuming that processing must continue with default deployment information")
                writestream.WriteLine()
            End If

            ' row is still 0 from the header reads. correctSchoolRow runs on each row before the
            ' filter, so rows that are then skipped still pass through it.
            Do While row < ds.Tables(0).Rows.Count
                ' school records

                correctSchoolRow(row)

                ' check if school ministerial record and if row is a ministerial record
                If (ds.Tables(0).Rows(row)("TSStatusFlag").ToString.Trim = "2" Or
                        ds.Tables(0).Rows(row)("TSStatusFlag").ToString.Trim = "3") And
                        (ds.Tables(0).Rows(row)("TSTransactionCategory").ToString.Trim = "3") Then

                    ' A row qualifies only with status flag "2" or "3" and category "3". Flag "3"
                    ' marks a row already sent, because exported rows are set to "3" below, so
                    ' such rows are re-sent only in recovery mode.
                    If schoolDatabaseRecoveryMode1 = False And ds.Tables(0).Rows(row)("TSStatusFlag").ToString.Trim = "3" Then     ' Not in recovery mode so ignore "already processed" rows
                        row = row + 1
                        Continue Do
                    End If
                Else
                    ' Any other status flag or category skips the row without writing a record or
                    ' changing the database.
                    row = row + 1
                    Continue Do
                End If

                '
                ' Start filling the top layout node
                '
                dataFound = True
                ' Unlike the local dataFound, this shared flag is only ever set to True here, so
                ' it can carry a True from an earlier run.
                _dataFoundForExport = True
                recordCount = recordCount + 1
                ' Each exported row gets its own SchoolInformation element holding one Record of
                ' type "2". Child elements are added in a fixed order, which sets their order in
                ' the output.
                topLayoutNode0 = xmlp.addChildOfChild(rootNode, "SchoolInformation")
                topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "Record", "type", "2")
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", , , emisNumber)
                columnValue = ds.Tables(0).Rows(row)("PostAddress1")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BoxPrivateBag", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("PostAddress2")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PostOffice", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("PostCode")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BoxBagPostalCode", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Address1")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If

                ' Added 4 November 2005
                If columnValue.ToString.Trim.Length > 0 Then
                    ' Splits on single spaces and sorts the tokens into number and name. For
                    ' example, "12 Main Road" gives StreetNumber 12 and StreetName " Main Road",
                    ' with the leading space the concatenation adds.
                    splitString = columnValue.ToString.Split(" ")
                    Dim j As Integer = 0
                    columnValue = ""
                    otherValue = ""
                    Do While j < splitString.Length
                        Try
                            ' Each token that parses as an integer overwrites the previous one, so
                            ' the last numeric token wins and all numeric tokens are left out of
                            ' the name. An empty token from a double space fails to parse and adds
                            ' an extra space to the name.
                            columnValue = Convert.ToInt32(splitString(j))
                        Catch ex As Exception
                            otherValue = otherValue & " " & splitString(j)
                        End Try
                        j = j + 1
                    Loop
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetNumber", , , columnValue)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetName", , , otherValue)
                Else
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetNumber", , , "")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetName", , , "")
                End If

                columnValue = ds.Tables(0).Rows(row)("Address2")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Suburb", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Address3")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                ' Address3 is copied as raw text into TownCityID without any lookup.
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TownCityID", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("PostCode")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                ' PostCode feeds both the box postal code above and this street postal code, so
                ' the two elements always carry the same value.
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PostalCode", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("TelCode1")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    ' Trims, then strips spaces and hyphens. For example, "021 - 555 1234" becomes
                    ' "021-5551234" and then "0215551234". The same clean-up is applied to every
                    ' telephone, fax and cellphone field.
                    columnValue = columnValue.ToString.Trim.Replace(" ", "")
                    columnValue = columnValue.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TelephoneCode", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Telephone1")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    columnValue = columnValue.ToString.Trim.Replace(" ", "")
                    columnValue = columnValue.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Telephone", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("FaxCode")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    columnValue = columnValue.ToString.Trim.Replace(" ", "")
                    columnValue = columnValue.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "FacsimileCode", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Fax")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    columnValue = columnValue.ToString.Trim.Replace(" ", "")
                    columnValue = columnValue.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Facsimile", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("EMail")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Email", , , columnValue)

                ' getRows replaces what ds holds, so the settings table is parked in dsPrevious.
                ' It must be put back before any further Rows(row) read from the settings table.
                dsPrevious = ds
                sql = "select * from Educators where Actual = 'Principal'"
                getRows(sql)
                Dim r As Integer = 0
                ' Only the first educator marked Principal is used. If there is none, both
                ' principal elements are written empty so the record keeps its shape.
                If r < ds.Tables(0).Rows.Count Then
                    columnValue = ds.Tables(0).Rows(r)("Initials")
                    If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                        columnValue = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalInitials", , , columnValue)

                    columnValue = ds.Tables(0).Rows(r)("SName")
                    If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                        columnValue = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalSurname", , , columnValue)
                Else
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalInitials", , , "")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalSurname", , , "")
                End If
                ' Restores the settings table so the following reads at index row hit the school
                ' row again rather than the educator result.
                ds = dsPrevious

                ' The principal's own telephone and cellphone come from the second and third
                ' number pairs on the settings row, not from the educator record.
                columnValue = ds.Tables(0).Rows(row)("TelCode2")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    columnValue = columnValue.ToString.Trim.Replace(" ", "")
                    columnValue = columnValue.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalTelephoneCode", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Telephone2")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    columnValue = columnValue.ToString.Trim.Replace(" ", "")
                    columnValue = columnValue.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalTelephone", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("TelCode3")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    columnValue = columnValue.ToString.Trim.Replace(" ", "")
                    columnValue = columnValue.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CellphoneCode", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Telephone3")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    columnValue = columnValue.ToString.Trim.Replace(" ", "")
                    columnValue = columnValue.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Cellphone", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("PersalPayPoint")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersalPayPointNumber", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("PersalComponent")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersalComponentNumber", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("DoubleShifts")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = "0"
                Else
                    ' Matched on the raw column value, unlike the lower-cased matches elsewhere;
                    ' only "Y" or "Yes" gives "1", and null or any other value gives "0".
                    Select Case columnValue
                        Case "N", "No"
                            columnValue = "0"
                        Case "Y", "Yes"
                            columnValue = "1"
                        Case Else
                            columnValue = "0"
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DoubleShiftSchool", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("HostSchool")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PlatoonHost", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("EmisHostSchool")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisHostSchool", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("HostTime")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HostTime", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("ExamAuthority")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ExamAuthority", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("ExamCentre")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ExamCentre", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("ExamCentreNumber")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ExamNumber", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Ownership")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = "1"
                Else
                    ' Only the exact text "Private/Independent" gives "2"; null and every other
                    ' value default to "1".
                    Select Case columnValue
                        Case "Public"
                            columnValue = "1"
                        Case "Private/Independent"
                            columnValue = "2"
                        Case Else
                            columnValue = "1"
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "InstitutionOwnership", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("LandOwnership")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = "1"
                Else
                    ' Lower-cased match, so "Church" gives "2". Null defaults to "1", while any
                    ' unlisted non-null value becomes "10"; the buildings field below uses the
                    ' same table.
                    Select Case columnValue.ToString.ToLower
                        Case "govt"
                            columnValue = "1"
                        Case "church"
                            columnValue = "2"
                        Case "mine"
                            columnValue = "3"
                        Case "farm"
                            columnValue = "4"
                        Case "hospital"
                            columnValue = "5"
                        Case "trust land"
                            columnValue = "6"
                        Case "private company"
                            columnValue = "7"
                        Case "private"
                            columnValue = "8"
                        Case "factory"
                            columnValue = "9"
                        Case Else
                            columnValue = "10"
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OwnershipLand", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("OwnerBuildings")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = "1"
                Else
                    Select Case columnValue.ToString.ToLower
                        Case "govt"
                            columnValue = "1"
                        Case "church"
                            columnValue = "2"
                        Case "mine"
                            columnValue = "3"
                        Case "farm"
                            columnValue = "4"
                        Case "hospital"
                            columnValue = "5"
                        Case "trust land"
                            columnValue = "6"
                        Case "private company"
                            columnValue = "7"
                        Case "private"
                            columnValue = "8"
                        Case "factory"
                            columnValue = "9"
                        Case Else
                            columnValue = "10"
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OwnerBuildings", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Specialisation")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    ' Unlisted or null values give an empty element; the arts case must match the
                    ' full comma-separated text exactly after lower-casing.
                    Select Case columnValue.ToString.ToLower
                        Case "agriculture"
                            columnValue = "1"
                        Case "arts, drama, music or ballet"
                            columnValue = "2"
                        Case "commercial"
                            columnValue = "3"
                        Case "technical"
                            columnValue = "4"
                        Case "comprehensive"
                            columnValue = "5"
                        Case Else
                            columnValue = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Specialisation", , , columnValue)

                ' Get lowest and highest grade settings

                dsPrevious = ds
                ' Same park-and-restore pattern as the principal lookup; only the first CycleInfo
                ' row supplies the grade range, and an empty table writes both grade elements
                ' empty.
                sql = "select * from CycleInfo"
                getRows(sql)
                r = 0
                If r < ds.Tables(0).Rows.Count Then
                    columnValue = ds.Tables(0).Rows(r)("LowestGrade")        ' retrieves the numeric grade on SA-SAMS
                    If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                        columnValue = ""
                    Else
                        ' map the SA-SAMS numeric grade value to the LURITS grade value
                        Select Case columnValue
                            ' Each numeric grade maps to its value plus two, so -1 becomes "1", 0
                            ' becomes "2" and 12 becomes "14". Values outside -1 to 12 give an
                            ' empty element.
                            Case -1
                                columnValue = "1"
                            Case 0
                                columnValue = "2"
                            Case 1
                                columnValue = "3"
                            Case 2
                                columnValue = "4"
                            Case 3
                                columnValue = "5"
                            Case 4
                                columnValue = "6"
                            Case 5
                                columnValue = "7"
                            Case 6
                                columnValue = "8"
                            Case 7
                                columnValue = "9"
                            Case 8
                                columnValue = "10"
                            Case 9
                                columnValue = "11"
                            Case 10
                                columnValue = "12"
                            Case 11
                                columnValue = "13"
                            Case 12
                                columnValue = "14"
                            Case Else
                                columnValue = ""
                        End Select
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LowestGrade", , , columnValue)

                    ' Same mapping as LowestGrade; the two values are not checked against each
                    ' other.
                    columnValue = ds.Tables(0).Rows(r)("HighestGrade")        ' retrieves the numeric grade on SA-SAMS
                    If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                        columnValue = ""
                    Else
                        ' map the SA-SAMS numeric grade value to the LURITS grade value
                        Select Case columnValue
                            Case -1
                                columnValue = "1"
                            Case 0
                                columnValue = "2"
                            Case 1
                                columnValue = "3"
                            Case 2
                                columnValue = "4"
                            Case 3
                                columnValue = "5"
                            Case 4
                                columnValue = "6"
                            Case 5
                                columnValue = "7"
                            Case 6
                                columnValue = "8"
                            Case 7
                                columnValue = "9"
                            Case 8
                                columnValue = "10"
                            Case 9
                                columnValue = "11"
                            Case 10
                                columnValue = "12"
                            Case 11
                                columnValue = "13"
                            Case 12
                                columnValue = "14"
                            Case Else
                                columnValue = ""
                        End Select
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HighestGrade", , , columnValue)
                Else
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LowestGrade", , , "")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HighestGrade", , , "")
                End If
                ' The settings table must be back in ds before Multigrade and the later fields,
                ' and before the status stamping and database update, which act on ds.
                ds = dsPrevious

                ' Copied as stored, without mapping.
                columnValue = ds.Tables(0).Rows(row)("Multigrade")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Multigrade", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("SGBStatus")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = "0"
                Else
                    ' Only "21" marks the school as section 21 with "1"; "non21", "none", null and
                    ' anything else give "0".
                    Select Case columnValue.ToString.ToLower
                        Case "non21"
                            columnValue = "0"
                        Case "none"
                            columnValue = "0"
                        Case "21"
                            columnValue = "1"
                        Case Else
                            columnValue = "0"
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Section21ID", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("MaintainProperty")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    ' The Boolean columns map False to "0" and True to "1", and null gives an
                    ' empty element. The same pattern repeats for the service flags that follow.
                    Select Case columnValue
                        Case False
                            columnValue = "0"
                        Case True
                            columnValue = "1"
                        Case Else
                            columnValue = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "MaintainPropertyID", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("ExtraMural")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    Select Case columnValue
                        Case False
                            columnValue = "0"
                        Case True
                            columnValue = "1"
                        Case Else
                            columnValue = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ExtraMuralID", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Textbooks")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    Select Case columnValue
                        Case False
                            columnValue = "0"
                        Case True
                            columnValue = "1"
                        Case Else
                            columnValue = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TextbooksID", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Services")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    Select Case columnValue
                        Case False
                            columnValue = "0"
                        Case True
                            columnValue = "1"
                        Case Else
                            columnValue = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ServicesID", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("Abet")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    Select Case columnValue
                        Case False
                            columnValue = "0"
                        Case True
                            columnValue = "1"
                        Case Else
                            columnValue = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "AbetID", , , columnValue)

                columnValue = ds.Tables(0).Rows(row)("OtherFunctions")
                If columnValue Is Nothing Or columnValue Is System.DBNull.Value Then
                    columnValue = ""
                Else
                    Select Case columnValue
                        Case False
                            columnValue = "0"
                        Case True
                            columnValue = "1"
                        Case Else
                            columnValue = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherFunctionsID", , , columnValue)

                ' update the SA-SAMS database to indicate that the records were extracted
                ' Correction reports then indicate this and records are verified later 

                ds.Tables(0).Rows(row)("TSSentFileName") = fileName
                ' Marking the in-memory row as sent with flag "3" and this run's file name is what
                ' makes the filter above skip it on a later run unless recovery mode is on.
                ds.Tables(0).Rows(row)("TSStatusFlag") = "3"
                ' Uses the run's single timestamp, so all rows exported together carry the same
                ' update time.
                ds.Tables(0).Rows(row)("TSDateLastUpdate") = lastDateTime
                ds.Tables(0).Rows(row)("TSLastUpdatedBy") = "School Maintenance"

                ' update archive table without changing the date updated
                da.UpdateCommand = New OleDbCommand("update General_Info set TSSentFileName = @fileName, " &
                            "TSStatusFlag = @TSStatusFlag, TSDateLastUpdate = @TSDateLastUpdate, " &
                            "TSLastUpdatedBy = @TSLastUpdatedBy where SchoolID = @SchoolID")

                ' SchoolID from the current row is the only value that ties the UPDATE statement
                ' to this school record.
                columnValue = ds.Tables(0).Rows(row)("SchoolID")
                da.UpdateCommand.Connection = dbConnection
                ' OleDb binds parameters by position, not by name, so the order of these Add calls
                ' must match the order of the placeholders in the statement above.
                da.UpdateCommand.Parameters.Add("@fileName", OleDbType.VarChar).Value = fileName
                da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = "3"
                da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = lastDateTime
                da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "School Maintenance"
                da.UpdateCommand.Parameters.Add("@SchoolID", OleDbType.Integer).Value = columnValue
                ' Pushes the changed row through the UpdateCommand just built. The status flag
                ' parameter is declared as an integer even though it is given the string "3".
                da.Update(ds)
                ' The command is rebuilt for each exported row, so its parameters are cleared and
                ' it is disposed here to avoid piling up parameters on the next pass.
                da.UpdateCommand.Parameters.Clear()
                da.UpdateCommand.Dispose()

                row = row + 1
            Loop
            ' dataFound stays False when no row passed the filter. The run then ends with fileName
            ' cleared and no header or trailer, though the report writer is left open.
            If Not dataFound Then           ' No School records to report - get outa here
                fileName = Nothing
                Exit Sub
            End If

            ' The header Record of type "1" goes into the Header element created before the loop,
            ' so it sits ahead of the school records in the output.
            topHeaderNode = xmlp.addChildOfChild(headerNode, "Record", "type", "1")
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "Filename", , , fileName)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "ProvinceID", , , provinceId)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "EmisNumber", , , emisNumber)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "StatusID", , , schoolStatusId)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "TransactionCategoryID", , , transactionCategory)

            ' Called only after at least one record was written; the SequenceNumber element reads
            ' the sequenceNumber field this call leaves behind.
            Call getSequenceNumber(transactionCategory)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "SequenceNumber", , , sequenceNumber)

            ' fileDate comes from the same clock reading as the file name, in yyyy-MM-dd form.
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "DateCreated", , , fileDate)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "CreatedBy", , , createdBy)

            ' Trailer Record
            trailerNode = xmlp.addChildOfChild(rootNode, "Trailer")
            ' The trailer Record of type "9" repeats the file name and closes the document after
            ' all SchoolInformation elements.
            topTrailerNode = xmlp.addChildOfChild(trailerNode, "Record", "type", "9")
            nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "FileName", , , fileName)
            ' For example, a run where two rows pass the filter writes "2"; rows skipped by the
            ' status filter are not counted.
            Dim sC As String = recordCount.ToString
            nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "NumberOfRecords", , , sC)

        End If
    End Sub


End Class
