Imports System.Data.OleDb
Imports System.Xml
Imports System.IO
Imports System.Data.SqlClient
Imports System.DateTime
Imports System.Math
Partial Public Class SASamsInterfaceProcessor

    Private Sub createSchoolInterface(ByVal filepath As String)

        ' Program to prepare the xml feed to the Department of Education in respect of school information
        ' required for payment of school subsidies
        Dim CK As Object
        Dim CK1 As Object
        ' The time is captured once, so the file name, DateCreated and TSDateLastUpdate all carry
        ' the same timestamp.
        Dim lastDateTime As DateTime = Now
        Dim fileNameDate As String = lastDateTime.ToString("yyyyMMdd_HHmm")
        Dim fileDate As String = lastDateTime.ToString("yyyy-MM-dd")
        Dim createdBy As String = "SASAMSInterfaceProcessor"
        Dim deploymentFound As Boolean
        Dim dataFound As Boolean = False
        Dim recordCount As Integer = 0

        deploymentFound = True
        extractInterfaceFiles = False                 ' Default file processing actions is to disable file processing
        updateFeedbackFiles = False

        checkForTxSequenceReset = False               ' Default actions is to disable lt_tx0001 file sequence checking for 
        '                                              correctional processing

        'GET THE LATEST DEPLOYMENTID RECORD FROM THE LURITSDEPLOYMENTS TABLE (ADDED 2011/07/27)...
        sql = "select max(DeploymentId) from LuritsDatabaseDeployment"
        ' max() always returns one row. It holds DBNull when the table is empty, which is why the
        ' null case falls back to selecting every row.
        getRows(sql)
        If ds.Tables(0).Rows.Count > 0 Then
            CK = ds.Tables(0).Rows(0)(0)
            If CK Is Nothing Or CK Is System.DBNull.Value Then
                sql = "select * from LuritsDatabaseDeployment"
            Else
                Dim dID As Integer = CInt(CK)
                sql = "select * from LuritsDatabaseDeployment where DeploymentId = " & CStr(dID)
            End If
        Else
            sql = "select * from LuritsDatabaseDeployment"
        End If
        getRows(sql)
        Dim row As Integer
        If ds.Tables(0).Rows.Count <= 0 Then
            'NO DEPLOYMENT INFORMATION WAS DETECTED ON THE SA-SAMS DATABASE
            'FOR NOW ASSUME CONTINUE PROCESSING WITH DEFAULT DEPLOYMENT INFORMATION...
            deploymentFound = False
            deploymentCode = ""
            ' With no deployment row at all, processing continues with an empty code and the
            ' current time.
            deploymentDate = DateTime.Now
            createDeploymentData(deploymentCode, deploymentDate)
        Else
            ' Only the first row is read. After the fallback query this may be any deployment row.
            row = 0
            CK1 = ds.Tables(0).Rows(row)("DeploymentCode")
            If CK1 Is Nothing Or CK1 Is System.DBNull.Value Then
                deploymentFound = False
                deploymentCode = ""
            Else
                deploymentCode = CK1.ToString.Trim
            End If
            CK1 = ds.Tables(0).Rows(row)("DeploymentDate")
            If CK1 Is Nothing Or CK1 Is System.DBNull.Value Then
                ' A missing date defaults to now. The deployment date check below then passes
                ' unless the recorded processing date is later than now.
                deploymentDate = DateTime.Now
            Else
                deploymentDate = CK1
            End If
            Dim dID As Integer = CInt(ds.Tables(0).Rows(row)("DeploymentId"))
            setDeploymentData(dID, deploymentCode, deploymentDate)
        End If

        rootNode = xmlp.addChildOfRoot("SchoolMaintenance", "xmlns", "urn:schoolmaint-schema")

        sql = "select * from General_Info"
        getRows(sql)
        ' With no school rows, fileName is cleared and no file is produced. The root element has
        ' already been created at this point.
        If ds.Tables(0).Rows.Count <= 0 Then
            fileName = Nothing
            Exit Sub
        End If

        headerNode = xmlp.addChildOfChild(rootNode, "Header")

        ' Get the ministerial type flag
        row = 0
        CK = ds.Tables(0).Rows(row)("TSSchoolStatus")
        If CK Is Nothing Or CK Is System.DBNull.Value Then
            CK = ""
        End If
        schoolStatusId = CK


        Try
            ' The column may be absent from General_Info, and any failure reading it leaves
            ' tsIncludesANA empty.
            If ds.Tables(0).Columns.Contains("TSIncludesANA") Then
                CK = ds.Tables(0).Rows(row)("TSIncludesANA")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                tsIncludesANA = CK
            Else
                tsIncludesANA = ""
            End If
        Catch ex As Exception
            tsIncludesANA = ""
        End Try


        ' Extraction is switched on only for status 1 or 3 in environment "s", or status 7 or 8 in
        ' environment "p". Every other combination leaves it off.
        If (schoolStatusId = "1" Or schoolStatusId = "3") And environment = "s" Then
            extractInterfaceFiles = True
        End If

        ' Only the status 7/8 path in environment "p" enables the sequence reset check.
        If (schoolStatusId = "7" Or schoolStatusId = "8") And environment = "p" Then
            extractInterfaceFiles = True
            checkForTxSequenceReset = True
        End If

        ' Feedback updates are enabled only in environment "s", for any of the four statuses.
        If (schoolStatusId = "1" Or schoolStatusId = "3" Or schoolStatusId = "7" Or schoolStatusId = "8") And environment = "s" Then
            updateFeedbackFiles = True
        End If

        CK = ds.Tables(0).Rows(row)("TSTransactionCategory")
        If CK Is Nothing Or CK Is System.DBNull.Value Then
            CK = ""
        End If
        Dim transactionCategory As String
        transactionCategory = CK        ' Post-provisioning =2 ; Ministerial process = 3

        ' Get the provinceId from the sa-sams database
        CK = ds.Tables(0).Rows(row)("ProvincialDep")
        If CK Is Nothing Or CK Is System.DBNull.Value Then
            CK = ""
        Else
            ' Names are lowercased but not trimmed, so they must match exactly. For example,
            ' "kwazulu natal" needs the space, and "KwaZulu-Natal" falls through to an empty
            ' provinceId.
            Select Case CK.ToString.ToLower
                Case "western cape"
                    CK = "1"
                Case "eastern cape"
                    CK = "2"
                Case "northern cape"
                    CK = "3"
                Case "free state"
                    CK = "4"
                Case "kwazulu natal"
                    CK = "5"
                Case "north west"
                    CK = "6"
                Case "gauteng"
                    CK = "7"
                Case "mpumalanga"
                    CK = "8"
                Case "limpopo"
                    CK = "9"
                Case "national"
                    CK = "99"
                Case Else
                    CK = ""
            End Select
        End If
        provinceId = CK

        CK = ds.Tables(0).Rows(row)("EmisCode")
        If CK Is Nothing Or CK Is System.DBNull.Value Then
            CK = ""
        End If
        ' The trimmed EMIS number is used in the file name, the report path and every record.
        emisNumber = CK.ToString
        emisNumber = emisNumber.Trim

        ' With category "3" the name takes the form SASAMSInterface_<emis>_Tx03_yyyyMMdd_HHmm.xml.
        ' The "0" is always prefixed, so a two-digit category gives three digits after Tx.
        fileName = "SASAMSInterface_" & emisNumber & "_Tx" & "0" & transactionCategory & "_" & fileNameDate & ".xml"
        ' This timestamp comes from a separate call to Now, so near a minute boundary it can
        ' differ from fileNameDate.
        correctionReportPath = filepath & "\errors\SASAMSInterface_" & emisNumber & "_Correction_Report_" &
            Format(Now(), "yyyyMMdd_HHmm") & ".txt"

        getSchoolDatabaseData()
        ' A deployment dated on or before the last processed deployment date counts as already
        ' handled. Extraction is then turned off, and a note is appended to the correction report.
        If deploymentDate <= schoolDatabaseDeploymentDate Then
            extractInterfaceFiles = False

            ' The report is opened in append mode, and the errors folder under filepath must
            ' already exist.
            writestream = New StreamWriter(correctionReportPath, True)
            writestream.WriteLine()
            writestream.WriteLine("NO RECORDS FOR EMIS '" & emisNumber &
                "' WERE DETECTED FOR CORRECTION AS THE DATABASE WAS DEPLOYED ON " & Format(deploymentDate, "dd/MM/yyyy, HH:mm,") &
                " AND PROCESSED ON " & Format(schoolDatabaseDeploymentDate, "dd/MM/yyyy, HH:mm"))
            writestream.Close()
            ' Cleared so the feedback pass, which writes only to an open report, skips its notes.
            writestream = Nothing
        End If
        ' These flags can only switch processing off, never back on.
        If schoolDatabaseExtractionFlag = False Then
            extractInterfaceFiles = False
        End If
        If schoolDatabaseFeedbackFlag = False Then
            updateFeedbackFiles = False
        End If

        If extractInterfaceFiles = True Then

            ' From here schoolDatabaseDeploymentDate equals deploymentDate, so repeating the
            ' comparison above for the same deployment would disable extraction.
            schoolDatabaseDeploymentDate = deploymentDate

            writestream = New StreamWriter(correctionReportPath, True)
            writestream.WriteLine()
            writestream.WriteLine("CORRECTION REPORT FOR SCHOOL RECORDS ON EMIS " & emisNumber &
                " AS AT " & Format(DateTime.Now, "yyyy/MM/dd HH:mm"))
            writestream.WriteLine()
            If deploymentFound = False Then
                writestream.WriteLine("WARNING FOR SA-SAMS Missing LURITS deployment information on SA-SAMS database:  Assuming that processing must continue with default deployment information")
                writestream.WriteLine()
            End If

            ' row is still 0 here, so every General_Info row is visited. correctSchoolRow runs on
            ' each row before the filter below, including rows that are then skipped.
            Do While row < ds.Tables(0).Rows.Count
                ' school records

                correctSchoolRow(row)

                ' check if school ministerial record and if row is a ministerial record
                If (ds.Tables(0).Rows(row)("TSStatusFlag").ToString.Trim = "2" Or
                        ds.Tables(0).Rows(row)("TSStatusFlag").ToString.Trim = "3") And
                        (ds.Tables(0).Rows(row)("TSTransactionCategory").ToString.Trim = "3") Then

                    ' Only rows with category 3 and status 2 or 3 qualify. Status 2 rows are
                    ' always exported. Status 3 rows were already sent, so they are exported again
                    ' only in recovery mode.
                    If schoolDatabaseRecoveryMode1 = False And ds.Tables(0).Rows(row)("TSStatusFlag").ToString.Trim = "3" Then     ' Not in recovery mode so ignore "already processed" rows
                        row = row + 1
                        Continue Do
                    End If
                Else
                    row = row + 1
                    Continue Do
                End If

                '
                ' Start filling the top layout node
                '
                dataFound = True
                _dataFoundForExport = True
                recordCount = recordCount + 1
                ' One SchoolInformation element is added per exported row. Child elements appear
                ' in call order, so reordering these calls reorders the XML.
                topLayoutNode0 = xmlp.addChildOfChild(rootNode, "SchoolInformation")
                topLayoutNode1 = xmlp.addChildOfChild(topLayoutNode0, "Record", "type", "2")
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisNumber", , , emisNumber)
                CK = ds.Tables(0).Rows(row)("PostAddress1")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BoxPrivateBag", , , CK)

                CK = ds.Tables(0).Rows(row)("PostAddress2")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PostOffice", , , CK)

                CK = ds.Tables(0).Rows(row)("PostCode")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "BoxBagPostalCode", , , CK)

                CK = ds.Tables(0).Rows(row)("Address1")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If

                ' Added 4 November 2005
                If CK.ToString.Trim.Length > 0 Then
                    ' Tokens that parse as Int32 go to StreetNumber, and the last one wins. All
                    ' other tokens are appended to StreetName, each with a leading space. For
                    ' example, "12 Main Road" gives StreetNumber 12 and StreetName " Main Road".
                    ' "12A Main" gives an empty StreetNumber and StreetName " 12A Main".
                    splitString = CK.ToString.Split(" ")
                    Dim j As Integer = 0
                    CK = ""
                    CK1 = ""
                    Do While j < splitString.Length
                        Try
                            ' Double spaces produce empty tokens, and values beyond Int32
                            ' overflow. Both throw here and are appended to StreetName instead.
                            CK = Convert.ToInt32(splitString(j))
                        Catch ex As Exception
                            CK1 = CK1 & " " & splitString(j)
                        End Try
                        j = j + 1
                    Loop
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetNumber", , , CK)
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetName", , , CK1)
                Else
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetNumber", , , "")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "StreetName", , , "")
                End If

                CK = ds.Tables(0).Rows(row)("Address2")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Suburb", , , CK)

                CK = ds.Tables(0).Rows(row)("Address3")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TownCityID", , , CK)

                ' PostCode feeds both BoxBagPostalCode and PostalCode.
                CK = ds.Tables(0).Rows(row)("PostCode")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PostalCode", , , CK)

                CK = ds.Tables(0).Rows(row)("TelCode1")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    ' Only spaces and hyphens are removed, so "021 555-1234" becomes "0215551234".
                    ' Other separators such as brackets remain.
                    CK = CK.ToString.Trim.Replace(" ", "")
                    CK = CK.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TelephoneCode", , , CK)

                CK = ds.Tables(0).Rows(row)("Telephone1")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    CK = CK.ToString.Trim.Replace(" ", "")
                    CK = CK.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Telephone", , , CK)

                CK = ds.Tables(0).Rows(row)("FaxCode")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    CK = CK.ToString.Trim.Replace(" ", "")
                    CK = CK.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "FacsimileCode", , , CK)

                CK = ds.Tables(0).Rows(row)("Fax")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    CK = CK.ToString.Trim.Replace(" ", "")
                    CK = CK.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Facsimile", , , CK)

                CK = ds.Tables(0).Rows(row)("EMail")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Email", , , CK)

                ' getRows replaces ds, so the General_Info set is kept here and put back after the
                ' Educators lookup. An exit between the two would leave ds pointing at Educators.
                dsPrevious = ds
                sql = "select * from Educators where Actual = 'Principal'"
                getRows(sql)
                Dim r As Integer = 0
                ' Only the first principal row is used. With no ORDER BY, which row comes first is
                ' up to the database. Empty elements are written when no principal exists.
                If r < ds.Tables(0).Rows.Count Then
                    CK = ds.Tables(0).Rows(r)("Initials")
                    If CK Is Nothing Or CK Is System.DBNull.Value Then
                        CK = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalInitials", , , CK)

                    CK = ds.Tables(0).Rows(r)("SName")
                    If CK Is Nothing Or CK Is System.DBNull.Value Then
                        CK = ""
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalSurname", , , CK)
                Else
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalInitials", , , "")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalSurname", , , "")
                End If
                ' ds must be restored before the next column read, because row indexes
                ' General_Info, not Educators.
                ds = dsPrevious

                CK = ds.Tables(0).Rows(row)("TelCode2")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    CK = CK.ToString.Trim.Replace(" ", "")
                    CK = CK.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalTelephoneCode", , , CK)

                CK = ds.Tables(0).Rows(row)("Telephone2")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    CK = CK.ToString.Trim.Replace(" ", "")
                    CK = CK.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PrincipalTelephone", , , CK)

                CK = ds.Tables(0).Rows(row)("TelCode3")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    CK = CK.ToString.Trim.Replace(" ", "")
                    CK = CK.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "CellphoneCode", , , CK)

                CK = ds.Tables(0).Rows(row)("Telephone3")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    CK = CK.ToString.Trim.Replace(" ", "")
                    CK = CK.ToString.Trim.Replace("-", "")
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Cellphone", , , CK)

                CK = ds.Tables(0).Rows(row)("PersalPayPoint")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersalPayPointNumber", , , CK)

                CK = ds.Tables(0).Rows(row)("PersalComponent")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PersalComponentNumber", , , CK)

                CK = ds.Tables(0).Rows(row)("DoubleShifts")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = "0"
                Else
                    ' Only exact "N", "No", "Y" or "Yes" are recognised. Any other value,
                    ' including null, is sent as "0".
                    Select Case CK
                        Case "N", "No"
                            CK = "0"
                        Case "Y", "Yes"
                            CK = "1"
                        Case Else
                            CK = "0"
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "DoubleShiftSchool", , , CK)

                CK = ds.Tables(0).Rows(row)("HostSchool")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "PlatoonHost", , , CK)

                CK = ds.Tables(0).Rows(row)("EmisHostSchool")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "EmisHostSchool", , , CK)

                CK = ds.Tables(0).Rows(row)("HostTime")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HostTime", , , CK)

                CK = ds.Tables(0).Rows(row)("ExamAuthority")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ExamAuthority", , , CK)

                CK = ds.Tables(0).Rows(row)("ExamCentre")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ExamCentre", , , CK)

                CK = ds.Tables(0).Rows(row)("ExamCentreNumber")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ExamNumber", , , CK)

                CK = ds.Tables(0).Rows(row)("Ownership")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = "1"
                Else
                    ' Null and any value other than the two listed are sent as "1".
                    Select Case CK
                        Case "Public"
                            CK = "1"
                        Case "Private/Independent"
                            CK = "2"
                        Case Else
                            CK = "1"
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "InstitutionOwnership", , , CK)

                CK = ds.Tables(0).Rows(row)("LandOwnership")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    ' Null gives "1", but an unrecognised value gives "10". The same rule applies
                    ' to OwnerBuildings below.
                    CK = "1"
                Else
                    Select Case CK.ToString.ToLower
                        Case "govt"
                            CK = "1"
                        Case "church"
                            CK = "2"
                        Case "mine"
                            CK = "3"
                        Case "farm"
                            CK = "4"
                        Case "hospital"
                            CK = "5"
                        Case "trust land"
                            CK = "6"
                        Case "private company"
                            CK = "7"
                        Case "private"
                            CK = "8"
                        Case "factory"
                            CK = "9"
                        Case Else
                            CK = "10"
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OwnershipLand", , , CK)

                CK = ds.Tables(0).Rows(row)("OwnerBuildings")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = "1"
                Else
                    Select Case CK.ToString.ToLower
                        Case "govt"
                            CK = "1"
                        Case "church"
                            CK = "2"
                        Case "mine"
                            CK = "3"
                        Case "farm"
                            CK = "4"
                        Case "hospital"
                            CK = "5"
                        Case "trust land"
                            CK = "6"
                        Case "private company"
                            CK = "7"
                        Case "private"
                            CK = "8"
                        Case "factory"
                            CK = "9"
                        Case Else
                            CK = "10"
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OwnerBuildings", , , CK)

                CK = ds.Tables(0).Rows(row)("Specialisation")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    ' An unrecognised specialisation is sent as an empty value.
                    Select Case CK.ToString.ToLower
                        Case "agriculture"
                            CK = "1"
                        Case "arts, drama, music or ballet"
                            CK = "2"
                        Case "commercial"
                            CK = "3"
                        Case "technical"
                            CK = "4"
                        Case "comprehensive"
                            CK = "5"
                        Case Else
                            CK = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Specialisation", , , CK)

                ' Get lowest and highest grade settings

                dsPrevious = ds
                sql = "select * from CycleInfo"
                getRows(sql)
                r = 0
                If r < ds.Tables(0).Rows.Count Then
                    CK = ds.Tables(0).Rows(r)("LowestGrade")        ' retrieves the numeric grade on SA-SAMS
                    If CK Is Nothing Or CK Is System.DBNull.Value Then
                        CK = ""
                    Else
                        ' map the SA-SAMS numeric grade value to the LURITS grade value
                        Select Case CK
                            ' The SA-SAMS grade n maps to n + 2 for -1 through 12. For example, 7
                            ' becomes "9". Values outside that range become empty.
                            Case -1
                                CK = "1"
                            Case 0
                                CK = "2"
                            Case 1
                                CK = "3"
                            Case 2
                                CK = "4"
                            Case 3
                                CK = "5"
                            Case 4
                                CK = "6"
                            Case 5
                                CK = "7"
                            Case 6
                                CK = "8"
                            Case 7
                                CK = "9"
                            Case 8
                                CK = "10"
                            Case 9
                                CK = "11"
                            Case 10
                                CK = "12"
                            Case 11
                                CK = "13"
                            Case 12
                                CK = "14"
                            Case Else
                                CK = ""
                        End Select
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LowestGrade", , , CK)

                    CK = ds.Tables(0).Rows(r)("HighestGrade")        ' retrieves the numeric grade on SA-SAMS
                    If CK Is Nothing Or CK Is System.DBNull.Value Then
                        CK = ""
                    Else
                        ' map the SA-SAMS numeric grade value to the LURITS grade value
                        Select Case CK
                            Case -1
                                CK = "1"
                            Case 0
                                CK = "2"
                            Case 1
                                CK = "3"
                            Case 2
                                CK = "4"
                            Case 3
                                CK = "5"
                            Case 4
                                CK = "6"
                            Case 5
                                CK = "7"
                            Case 6
                                CK = "8"
                            Case 7
                                CK = "9"
                            Case 8
                                CK = "10"
                            Case 9
                                CK = "11"
                            Case 10
                                CK = "12"
                            Case 11
                                CK = "13"
                            Case 12
                                CK = "14"
                            Case Else
                                CK = ""
                        End Select
                    End If
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HighestGrade", , , CK)
                Else
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "LowestGrade", , , "")
                    nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "HighestGrade", , , "")
                End If
                ds = dsPrevious

                CK = ds.Tables(0).Rows(row)("Multigrade")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Multigrade", , , CK)

                CK = ds.Tables(0).Rows(row)("SGBStatus")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = "0"
                Else
                    ' Only "21" maps to "1". Null, "non21", "none" and anything else give "0".
                    Select Case CK.ToString.ToLower
                        Case "non21"
                            CK = "0"
                        Case "none"
                            CK = "0"
                        Case "21"
                            CK = "1"
                        Case Else
                            CK = "0"
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "Section21ID", , , CK)

                CK = ds.Tables(0).Rows(row)("MaintainProperty")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    ' Boolean columns map False to "0" and True to "1". Null gives empty. The same
                    ' pattern is used for the service flags below.
                    Select Case CK
                        Case False
                            CK = "0"
                        Case True
                            CK = "1"
                        Case Else
                            CK = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "MaintainPropertyID", , , CK)

                CK = ds.Tables(0).Rows(row)("ExtraMural")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    Select Case CK
                        Case False
                            CK = "0"
                        Case True
                            CK = "1"
                        Case Else
                            CK = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ExtraMuralID", , , CK)

                CK = ds.Tables(0).Rows(row)("Textbooks")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    Select Case CK
                        Case False
                            CK = "0"
                        Case True
                            CK = "1"
                        Case Else
                            CK = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "TextbooksID", , , CK)

                CK = ds.Tables(0).Rows(row)("Services")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    Select Case CK
                        Case False
                            CK = "0"
                        Case True
                            CK = "1"
                        Case Else
                            CK = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "ServicesID", , , CK)

                CK = ds.Tables(0).Rows(row)("Abet")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    Select Case CK
                        Case False
                            CK = "0"
                        Case True
                            CK = "1"
                        Case Else
                            CK = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "AbetID", , , CK)

                CK = ds.Tables(0).Rows(row)("OtherFunctions")
                If CK Is Nothing Or CK Is System.DBNull.Value Then
                    CK = ""
                Else
                    Select Case CK
                        Case False
                            CK = "0"
                        Case True
                            CK = "1"
                        Case Else
                            CK = ""
                    End Select
                End If
                nextLayoutNode1 = xmlp.addChildOfChild(topLayoutNode1, "OtherFunctionsID", , , CK)

                ' update the SA-SAMS database to indicate that the records were extracted
                ' Correction reports then indicate this and records are verified later 

                ds.Tables(0).Rows(row)("TSSentFileName") = fileName
                ds.Tables(0).Rows(row)("TSStatusFlag") = "3"
                ds.Tables(0).Rows(row)("TSDateLastUpdate") = lastDateTime
                ds.Tables(0).Rows(row)("TSLastUpdatedBy") = "School Maintenance"

                ' update archive table without changing the date updated
                da.UpdateCommand = New OleDbCommand("update General_Info set TSSentFileName = @fileName, " &
                            "TSStatusFlag = @TSStatusFlag, TSDateLastUpdate = @TSDateLastUpdate, " &
                            "TSLastUpdatedBy = @TSLastUpdatedBy where SchoolID = @SchoolID")

                CK = ds.Tables(0).Rows(row)("SchoolID")
                da.UpdateCommand.Connection = dbConnection
                ' OLE DB binds these parameters by position, not by name, so the Add calls must
                ' stay in the same order as the @ names in the UPDATE statement.
                da.UpdateCommand.Parameters.Add("@fileName", OleDbType.VarChar).Value = fileName
                da.UpdateCommand.Parameters.Add("@TSStatusFlag", OleDbType.Integer).Value = "3"
                da.UpdateCommand.Parameters.Add("@TSDateLastUpdate", OleDbType.Date).Value = lastDateTime
                da.UpdateCommand.Parameters.Add("@TSLastUpdatedBy", OleDbType.VarChar).Value = "School Maintenance"
                da.UpdateCommand.Parameters.Add("@SchoolID", OleDbType.Integer).Value = CK
                ' The parameter values are fixed, not mapped to source columns. Every row still
                ' marked modified in the table at this point would run the same statement against
                ' this row's SchoolID.
                da.Update(ds)
                da.UpdateCommand.Parameters.Clear()
                ' The command is disposed after each row, and the next exported row builds a fresh
                ' one.
                da.UpdateCommand.Dispose()

                row = row + 1
            Loop
            ' Extraction ran but no row qualified, so fileName is cleared. The nodes already built
            ' remain in xmlp.
            If Not dataFound Then           ' No School records to report - get outa here
                fileName = Nothing
                Exit Sub
            End If

            ' The header is filled after the loop, but its element was added before the first
            ' SchoolInformation element, so it still comes first in the document.
            topHeaderNode = xmlp.addChildOfChild(headerNode, "Record", "type", "1")
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "Filename", , , fileName)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "ProvinceID", , , provinceId)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "EmisNumber", , , emisNumber)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "StatusID", , , schoolStatusId)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "TransactionCategoryID", , , transactionCategory)

            ' A sequence number is requested only when at least one record was exported. The next
            ' line reads sequenceNumber.
            Call getSequenceNumber(transactionCategory)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "SequenceNumber", , , sequenceNumber)

            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "DateCreated", , , fileDate)
            nextHeaderChildNode = xmlp.addChildOfChild(topHeaderNode, "CreatedBy", , , createdBy)

            ' Trailer Record
            trailerNode = xmlp.addChildOfChild(rootNode, "Trailer")
            topTrailerNode = xmlp.addChildOfChild(trailerNode, "Record", "type", "9")
            nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "FileName", , , fileName)
            Dim sC As String = recordCount.ToString
            nextTrailerChildNode = xmlp.addChildOfChild(topTrailerNode, "NumberOfRecords", , , sC)

        End If
    End Sub


End Class
