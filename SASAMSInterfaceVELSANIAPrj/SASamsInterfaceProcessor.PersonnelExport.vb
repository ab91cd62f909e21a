' Builds the XML personnel export for transaction categories 13 to 17 inside the partial
' SASamsInterfaceProcessor class. createPersonnelInterface checks the category and a month
' setting, creates the root node, reads personnel rows into ds, then writes a header, one layout
' node per accepted row, and a trailer holding the written count. Results pass through class
' fields such as fileName, ds, rootNode and headerNode, and a fileName of Nothing tells callers
' that no file was produced.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Partial Public Class SASamsInterfaceProcessor

#Region "Variable Declaration"

#End Region

#Region "CREATING PersonnelLAYOUT"

    ''' <summary>
    ''' Every early exit sets fileName to Nothing, so callers must check it before using the output.
    ''' </summary>
    Private Sub createPersonnelInterface(ByVal transactionCategoryId As String)
        Dim moduleName As String
        Dim monthCheck As Integer
        Dim currentDate As String
        Dim runDate As DateTime
        Dim fileDateStamp, idNumber, personnelId, personnelType As String
        Dim rowsWritten As Boolean
        Dim recordCount, rowIndex As Integer
        runDate = DateTime.Now
        fileDateStamp = Format(DateTime.Now, "yyyyMMdd_HHmm")
        Dim currentYear As String = Format(DateTime.Now, "yyyy")
        currentDate = Format(DateTime.Now, "yyyy-MM-dd")
        idNumber = ""
        moduleName = "SASAMSInterfaceProcessor"
        rowsWritten = False
        If Not (transactionCategoryId = "13" Or transactionCategoryId = "14" Or transactionCategoryId = "15" Or transactionCategoryId = "16" Or transactionCategoryId = "17") Then
            fileName = Nothing
            Return
        End If
        ' Integer.Parse throws if the MonthCheck setting is missing or not an integer.
        monthCheck = Integer.Parse(System.Configuration.ConfigurationManager.AppSettings.Get("MonthCheck"))
        ' When LoadForPreviousYear is "true" in any letter case, months before MonthCheck are
        ' skipped; with MonthCheck 3, January and February produce no file.
        If String.Equals(System.Configuration.ConfigurationManager.AppSettings.Get("LoadForPreviousYear"), "true", StringComparison.CurrentCultureIgnoreCase) And DateTime.Now.Month < monthCheck Then
            fileName = Nothing
            Return
        End If
        ' The root node exists before any rows are read, even if the method later exits without a
        ' file.
        CreatePersonnelRootNode(transactionCategoryId)
        GetPersonnelInfo(transactionCategoryId)
        getRows(sql)
        If ds.Tables(0).Rows.Count <= 0 Then
            fileName = Nothing
            Return
        End If
        _dataFoundForExport = True
        headerNode = xmlp.addChildOfChild(rootNode, "Header", Nothing, Nothing, Nothing)
        fileName = BuildFileName(transactionCategoryId, fileDateStamp)
        GetPersonnelLeaveOfAbsenceInBulk()
        rowIndex = 0
        recordCount = 0
        While rowIndex < ds.Tables(0).Rows.Count
            personnelType = GetItemValue(rowIndex, "personneltype")
            ' Rejected rows advance the index but are not counted, so 10 rows with 3 rejected give
            ' a trailer count of 7.
            If Not correctPersonnelRow(rowIndex, personnelType, transactionCategoryId) Then
                rowIndex = rowIndex + 1
            Else
                rowsWritten = True
                CreatePersonnelTopLayoutNode(transactionCategoryId, rowIndex)
                personnelId = GetItemValue(rowIndex, "PersonnelID")
                idNumber = GetItemValue(rowIndex, "IDNumber")
                ' Categories 13, 14 and 17 write the full detail sections, while 15 and 16 write
                ' only the delete or transfer-out section.
                If transactionCategoryId = "13" Or transactionCategoryId = "14" Or transactionCategoryId = "17" Then
                    CreatePersonnelBioDetails(rowIndex, personnelType, idNumber, currentYear)
                    CreatePersonnelPostDetails(rowIndex)
                    CreatePersonnelAppointmentDetails(rowIndex, GetItemValue(rowIndex, "FName"), personnelType)
                    CreatePersonnelQualificationNode(rowIndex)
                    CreatePersonnelLuritsNumber(rowIndex, transactionCategoryId)
                    CreateEducatorSubjectsTaught(personnelId, idNumber, personnelType)
                    CreatePersonnelLeaveOfAbsence(personnelId, personnelType, idNumber)
                ElseIf transactionCategoryId = "15" Or transactionCategoryId = "16" Then
                    CreateStaffDeleteOrTransferOut(transactionCategoryId, personnelId, personnelType, rowIndex)
                End If
                UpdatePersonnelControlDetails(rowIndex, runDate, fileName)
                rowIndex = rowIndex + 1
                recordCount = recordCount + 1
            End If
        End While
        ' If every row was rejected, the header has already been added, but fileName is cleared
        ' and no trailer is written.
        If Not rowsWritten Then
            fileName = Nothing
            Return
        End If
        CreateTrailerRecord(transactionCategoryId, recordCount)
    End Sub

#End Region

End Class
