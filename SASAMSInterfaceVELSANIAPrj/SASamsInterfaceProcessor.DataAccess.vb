Imports System.IO
Imports System.IO.Compression
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Configuration
Imports Microsoft.Win32
Imports System.Net.Mail
Imports TaskScheduler

Partial Public Class SASamsInterfaceProcessor
  ' declare oledb connections
  ' the db connection are shared by all parts of this class
  'make these instances of oledb adapters and datasets
  'to be shared resources by the entire class
  'implementation of the system default attributes is enhanced using the following


  '----------------------------------------------------------------------------------------------------------
  '
  '   RELEASE CONNECTION (SHARED RESOURCE RELEASE)
  '
  '----------------------------------------------------------------------------------------------------------

  Private Sub releaseConnection()
    ' closes connections in order to release resources
    If dsPrevious IsNot Nothing Then
      dsPrevious.Dispose()
      dsPrevious = Nothing
    End If
    If ds IsNot Nothing Then
      ds.Dispose()
      ds = Nothing
    End If
    If dsPreviousPrevious IsNot Nothing Then
      dsPreviousPrevious.Dispose()
      dsPreviousPrevious = Nothing
    End If
    If dsPreviousPreviousPrevious IsNot Nothing Then
      dsPreviousPreviousPrevious.Dispose()
      dsPreviousPreviousPrevious = Nothing
    End If
    If da IsNot Nothing Then
      If da.UpdateCommand IsNot Nothing Then
        da.UpdateCommand.Dispose()
      End If
      da.Dispose()
      da = Nothing
    End If
    ' dbConnection must be set or Close throws. The system connection, dsSystem and daSystem are
    ' not released here.
    dbConnection.Close()
    dbConnection.Dispose()
    dbConnection = Nothing
  End Sub

  '----------------------------------------------------------------------------------------------------------
  '
  '   GET ROWS
  '
  '----------------------------------------------------------------------------------------------------------

  Private Sub getSystemRows(ByVal sql As String)
    ' subroutine to get system rows from OLEDb as a dataset
    dsSystem = New DataSet()
    ' dsSystem and daSystem are replaced on every call, so an earlier system result is gone once
    ' another system query runs.
    daSystem = New OleDbDataAdapter(sql, dbSystemConnection)
    Try
      ' fill dataset with rows for current emis number
      daSystem.Fill(dsSystem)
    Finally
      ' dispose resources relating to the getRows
      daSystem.Dispose()
    End Try
  End Sub

  Private Sub getSystemRows(ByVal sql As String, ByVal ParamArray parameterValues As String())
    ' subroutine to get system rows from OLEDb as a dataset, passing the values as positional parameters
    dsSystem = New DataSet()
    daSystem = New OleDbDataAdapter(sql, dbSystemConnection)
    Try
      For Each parameterValue As String In parameterValues
        ' Values bind in order to the ? marks, so callers must pass them in the order the SQL
        ' names them. A Nothing value is sent as an empty string.
        daSystem.SelectCommand.Parameters.AddWithValue("?", If(parameterValue, ""))
      Next
      ' fill dataset with rows for current emis number
      daSystem.Fill(dsSystem)
    Finally
      ' dispose resources relating to the getRows
      daSystem.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' Fill adds rows to whatever tmpDs already holds rather than clearing it, so tmpDs must be an
  ''' existing dataset.
  ''' </summary>
  Private Sub getRows(ByVal sql As String, ByRef tmpDs As DataSet)
    ' subroutine to get rows from OLEDb as a dataset
    da = New OleDbDataAdapter(sql, dbConnection)
    Try
      ' fill dataset with rows for current emis number
      da.Fill(tmpDs)
    Finally
      ' dispose resources relating to the getRows
      da.Dispose()
    End Try
  End Sub

  Private Sub getRows(ByVal sql As String)
    ' subroutine to get rows from OLEDb as a dataset

    ds = New DataSet()
    ' ds is replaced on every call. Rows read earlier stay reachable only through other
    ' references.
    da = New OleDbDataAdapter(sql, dbConnection)
    Try
      ' fill dataset with rows for current emis number
      da.Fill(ds)
    Finally
      ' dispose resources relating to the getRows
      da.Dispose()
    End Try
  End Sub

  '----------------------------------------------------------------------------------------------------------
  '
  '   GET SCHOOL DATABASE DATA
  '
  '----------------------------------------------------------------------------------------------------------

  Private Sub getSchoolDatabaseData()
    ' reads the system data attributes of the current emis number from the data section
    ' of the system interface database, adding the row with extraction and feedback on when there is none
    sql = "select * from SchoolDatabases where SchoolDatabaseEMISCode = ?"
    getSystemRows(sql, emisNumber)
    If dsSystem.Tables(0).Rows.Count = 0 Then
      Dim insertCommand As New OleDbCommand("insert into SchoolDatabases (SchoolDatabaseEMISCode, SchoolDatabaseExtractionFlag, SchoolDatabaseFeedbackFlag) values (?, ?, ?)", dbSystemConnection)
      If dbSystemConnection.State <> ConnectionState.Open Then dbSystemConnection.Open()
      insertCommand.Parameters.Add("@SchoolDatabaseEMISCode", OleDbType.VarChar).Value = emisNumber
      insertCommand.Parameters.Add("@SchoolDatabaseExtractionFlag", OleDbType.Boolean).Value = True
      insertCommand.Parameters.Add("@SchoolDatabaseFeedbackFlag", OleDbType.Boolean).Value = True
      insertCommand.ExecuteNonQuery()
      insertCommand.Dispose()
      getSystemRows(sql, emisNumber)
    End If
    ' an empty value reads as Nothing, which gives an empty code, the earliest date and a flag that is off
    Dim schoolDatabaseRow As DataRow = dsSystem.Tables(0).Rows(0)
    Dim readValue = Function(columnName As String) If(IsDBNull(schoolDatabaseRow(columnName)), Nothing, schoolDatabaseRow(columnName))
    schoolDatabaseDeploymentCode = readValue("SchoolDatabaseDeploymentCode")
    schoolDatabaseDeploymentDate = readValue("SchoolDatabaseDeploymentDate")
    schoolDatabaseExtractionDate = readValue("SchoolDatabaseExtractionDate")
    schoolDatabaseFeedbackDate = readValue("SchoolDatabaseFeedbackDate")
    schoolDatabaseExtractionFlag = readValue("SchoolDatabaseExtractionFlag")
    schoolDatabaseFeedbackFlag = readValue("SchoolDatabaseFeedbackFlag")
    schoolDatabaseRecoveryMode1 = readValue("SchoolDatabaseRecoveryMode1")
    schoolDatabaseRecoveryMode2 = readValue("SchoolDatabaseRecoveryMode2")
    schoolDatabaseRecoveryMode3 = readValue("SchoolDatabaseRecoveryMode3")
  End Sub

  '----------------------------------------------------------------------------------------------------------
  '
  '   SET SCHOOL DATABASE DATA
  '
  '----------------------------------------------------------------------------------------------------------

  Private Sub setSchoolDatabaseData()
    ' writes the system data attributes of the current emis number back into the data section
    ' of the system interface database
    ' update the system row

    sql = "select * from SchoolDatabases where SchoolDatabaseEMISCode = ?"
    ' get the rows based on sql above
    getSystemRows(sql, emisNumber)
    ' An EMIS number with no row writes nothing, and no row is created here.
    If dsSystem.Tables(0).Rows.Count > 0 Then
      ' fill the dataset with data
      dsSystem.Tables(0).Rows(0).Item("SchoolDatabaseDeploymentCode") = schoolDatabaseDeploymentCode
      ' Update only runs the update command for rows marked modified, so these assignments are
      ' what make it write. The values sent come from the fields bound below, not from the row.
      dsSystem.Tables(0).Rows(0).Item("SchoolDatabaseDeploymentDate") = schoolDatabaseDeploymentDate
      dsSystem.Tables(0).Rows(0).Item("SchoolDatabaseExtractionDate") = schoolDatabaseExtractionDate
      dsSystem.Tables(0).Rows(0).Item("SchoolDatabaseFeedbackDate") = schoolDatabaseFeedbackDate
      dsSystem.Tables(0).Rows(0).Item("SchoolDatabaseExtractionFlag") = schoolDatabaseExtractionFlag
      dsSystem.Tables(0).Rows(0).Item("SchoolDatabaseFeedbackFlag") = schoolDatabaseFeedbackFlag
      dsSystem.Tables(0).Rows(0).Item("SchoolDatabaseRecoveryMode1") = schoolDatabaseRecoveryMode1
      dsSystem.Tables(0).Rows(0).Item("SchoolDatabaseRecoveryMode2") = schoolDatabaseRecoveryMode2
      dsSystem.Tables(0).Rows(0).Item("SchoolDatabaseRecoveryMode3") = schoolDatabaseRecoveryMode3

      ' update data source with new version row from data set
      daSystem.UpdateCommand = New OleDbCommand("update SchoolDatabases set SchoolDatabaseDeploymentCode = @SchoolDatabaseDeploymentCode, SchoolDatabaseDeploymentDate = @SchoolDatabaseDeploymentDate, SchoolDatabaseExtractionDate = @SchoolDatabaseExtractionDate, SchoolDatabaseFeedbackDate = @SchoolDatabaseFeedbackDate, SchoolDatabaseExtractionFlag = @SchoolDatabaseExtractionFlag, SchoolDatabaseFeedbackFlag = @SchoolDatabaseFeedbackFlag, SchoolDatabaseRecoveryMode1 = @SchoolDatabaseRecoveryMode1, SchoolDatabaseRecoveryMode2 = @SchoolDatabaseRecoveryMode2, SchoolDatabaseRecoveryMode3 = @SchoolDatabaseRecoveryMode3 where SchoolDatabaseID = @SchoolDatabaseID")
      ' open the connection if it not open
      If dbSystemConnection.State <> ConnectionState.Open Then dbSystemConnection.Open()

      ' assign connection to command's connection
      daSystem.UpdateCommand.Connection = dbSystemConnection

      ' update the command's parameters based on the retrieved dataset row
      daSystem.UpdateCommand.Parameters.Add("@SchoolDatabaseDeploymentCode", OleDbType.VarChar).Value = schoolDatabaseDeploymentCode
      ' OLE DB binds these parameters by position, not by name, so the Add order must follow the
      ' placeholders in the update text, with the deployment code added just above as the first.
      daSystem.UpdateCommand.Parameters.Add("@SchoolDatabaseDeploymentDate", OleDbType.Date).Value = schoolDatabaseDeploymentDate
      daSystem.UpdateCommand.Parameters.Add("@SchoolDatabaseExtractionDate", OleDbType.Date).Value = schoolDatabaseExtractionDate
      daSystem.UpdateCommand.Parameters.Add("@SchoolDatabaseFeedbackDate", OleDbType.Date).Value = schoolDatabaseFeedbackDate
      daSystem.UpdateCommand.Parameters.Add("@SchoolDatabaseExtractionFlag", OleDbType.Boolean).Value = schoolDatabaseExtractionFlag
      daSystem.UpdateCommand.Parameters.Add("@SchoolDatabaseFeedbackFlag", OleDbType.Boolean).Value = schoolDatabaseFeedbackFlag
      daSystem.UpdateCommand.Parameters.Add("@SchoolDatabaseRecoveryMode1", OleDbType.Boolean).Value = schoolDatabaseRecoveryMode1
      daSystem.UpdateCommand.Parameters.Add("@SchoolDatabaseRecoveryMode2", OleDbType.Boolean).Value = schoolDatabaseRecoveryMode2
      daSystem.UpdateCommand.Parameters.Add("@SchoolDatabaseRecoveryMode3", OleDbType.Boolean).Value = schoolDatabaseRecoveryMode3
      Dim tmpObj As Object = dsSystem.Tables(0).Rows(0).Item("SchoolDatabaseID")
      ' The key is bound last to match the where clause. It comes from the row just read, so only
      ' that school's row is changed.
      daSystem.UpdateCommand.Parameters.Add("@SchoolDatabaseID", OleDbType.Integer).Value = tmpObj

      ' update the dataset back to the data source
      daSystem.Update(dsSystem)

      ' release the data adapter update command
      daSystem.UpdateCommand.Parameters.Clear()
      daSystem.UpdateCommand.Dispose()

    End If
  End Sub

  '----------------------------------------------------------------------------------------------------------
  '
  '   CREATE DEPLOYMENT DATA
  '
  '----------------------------------------------------------------------------------------------------------

  Private Sub createDeploymentData(ByVal deploymentCode As String, ByVal deploymentDate As DateTime)
    ' creates a data section deployment row having the deploymentCode and deploymentDate
    ' set up insertcommand on data adapter

    da.InsertCommand = New OleDbCommand("insert into LuritsDatabaseDeployment (DeploymentCode, DeploymentDate) values (@DeploymentCode, @DeploymentDate)")
    ' open the connection if it not open
    If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()
    ' assign connection to command's connection
    Dim tmpRows As Integer
    ' ds and da must already be set by an earlier getRows. The insert itself runs straight on the
    ' connection.
    Dim tmpRow As DataRow = ds.Tables(0).NewRow()
    da.InsertCommand.Connection = dbConnection
    ' update the command's parameters based on the retrieved dataset row
    da.InsertCommand.Parameters.Add("@DeploymentCode", OleDbType.VarChar).Value = deploymentCode
    tmpRow("DeploymentCode") = deploymentCode
    da.InsertCommand.Parameters.Add("@DeploymentDate", OleDbType.Date).Value = deploymentDate
    tmpRow("DeploymentDate") = deploymentDate
    tmpRows = da.InsertCommand.ExecuteNonQuery()
    da.InsertCommand.Parameters.Clear()
    da.InsertCommand.Dispose()

  End Sub

  '----------------------------------------------------------------------------------------------------------
  '
  '   SET DEPLOYMENT DATA
  '
  '----------------------------------------------------------------------------------------------------------

  Private Sub setDeploymentData(ByVal deploymentId As Integer, ByVal deploymentCode As String, ByVal deploymentDate As DateTime)
    ' Only the first row of ds is changed, and its own deploymentId is the key, so ds must hold
    ' the target row first.
    ds.Tables(0).Rows(0).Item("DeploymentCode") = deploymentCode
    ds.Tables(0).Rows(0).Item("DeploymentDate") = deploymentDate
    ' update data source with new version row from data set
    da.UpdateCommand = New OleDbCommand("update LuritsDatabaseDeployment set deploymentCode = @deploymentCode, deploymentDate = @deploymentDate where deploymentId = @deploymentId")
    ' open the connection if it not open
    If dbConnection.State <> ConnectionState.Open Then dbConnection.Open()
    ' assign connection to command's connection
    da.UpdateCommand.Connection = dbConnection
    ' update the command's parameters based on the retrieved dataset row
    da.UpdateCommand.Parameters.Add("@deploymentCode", OleDbType.VarChar).Value = deploymentCode
    ' Bound in placeholder order: code, date, then the key.
    da.UpdateCommand.Parameters.Add("@deploymentDate", OleDbType.Date).Value = deploymentDate
    Dim tmpObj As Object = ds.Tables(0).Rows(0).Item("deploymentId")
    da.UpdateCommand.Parameters.Add("@deploymentId", OleDbType.Integer).Value = tmpObj
    ' update the dataset back to the data source
    da.Update(ds)
    ' release the data adapter update command
    da.UpdateCommand.Parameters.Clear()
    da.UpdateCommand.Dispose()

  End Sub

  '----------------------------------------------------------------------------------------------------------
  '
  '   SEQUENCE NUMBER MAINTENANCE
  '
  '----------------------------------------------------------------------------------------------------------

  Private Sub resetSequenceNumber(ByVal resetEmisNumber As String, ByVal resetTransactionCategory As String, ByVal resetValue As Integer)
    ' updates the sequence number to the value received
    ' call modes include RESET / setting to default value

    If dbSystemConnection.State <> ConnectionState.Open Then
      ' Only o, p and s request a control database. Any other value leaves dbSystemConnection as
      ' it is.
      If environment = "o" Then
        requestSystemConnection(configBase & "\SASAMSInterfaceControlPOP.mdb", "Admin", "<ACCESS_DB_PASSWORD>")
      End If
      If environment = "p" Then
        requestSystemConnection(configBase & "\SASAMSInterfaceControlProvince.mdb", "Admin", "<ACCESS_DB_PASSWORD>")
      End If
      If environment = "s" Then
        requestSystemConnection(configBase & "\SASAMSInterfaceControlSchool.mdb", "Admin", "<ACCESS_DB_PASSWORD>")
      End If
    End If

    sql = "select * from TransactionFiles where TransactionFileCode = ? and TransactionFileEmisCode = ?"
    ' Category first, then EMIS number, matching the placeholder order in the select.
    getSystemRows(sql, resetTransactionCategory, resetEmisNumber)
    ' With no matching row nothing is written and no row is created. Otherwise the stored file
    ' name is cleared and the number set to resetValue.
    If dsSystem.Tables(0).Rows.Count > 0 Then
      dsSystem.Tables(0).Rows(0).Item("TransactionFileName") = ""
      dsSystem.Tables(0).Rows(0).Item("TransactionFileSeqNo") = resetValue

      daSystem.UpdateCommand = New OleDbCommand("update TransactionFiles set TransactionFileName = @fileName, TransactionFileSeqNo = @fileSeqNo where TransactionFileID = @fileTxID")
      ' open the connection if it not open
      If dbSystemConnection.State <> ConnectionState.Open Then dbSystemConnection.Open()
      ' assign connection to command's connection
      daSystem.UpdateCommand.Connection = dbSystemConnection
      ' update the command's parameters based on the retrieved dataset row
      daSystem.UpdateCommand.Parameters.Add("@fileName", OleDbType.VarChar).Value = ""
      ' Bound in placeholder order: file name, sequence number, then the row key.
      daSystem.UpdateCommand.Parameters.Add("@fileSeqNo", OleDbType.Integer).Value = resetValue

      Dim tmpObj As Object = dsSystem.Tables(0).Rows(0).Item("TransactionFileID")
      daSystem.UpdateCommand.Parameters.Add("@fileTxID", OleDbType.Integer).Value = tmpObj
      ' update the dataset back to the data source
      daSystem.Update(dsSystem)
      ' release the data adapter update command
      daSystem.UpdateCommand.Parameters.Clear()
      daSystem.UpdateCommand.Dispose()
    End If
  End Sub

  Private Sub rollBackSequenceNumber(ByVal resetEmisNumber As String, ByVal resetTransactionCategory As String)
    ' when an exception occurs, the sequence number needs to be rolled back to the previous value
    ' updates the current sequence number to the previous value if not zero

    If dbSystemConnection.State <> ConnectionState.Open Then
      If environment = "o" Then
        requestSystemConnection(configBase & "\SASAMSInterfaceControlPOP.mdb", "Admin", "<ACCESS_DB_PASSWORD>")
      End If
      If environment = "p" Then
        requestSystemConnection(configBase & "\SASAMSInterfaceControlProvince.mdb", "Admin", "<ACCESS_DB_PASSWORD>")
      End If
      If environment = "s" Then
        requestSystemConnection(configBase & "\SASAMSInterfaceControlSchool.mdb", "Admin", "<ACCESS_DB_PASSWORD>")
      End If
    End If

    sql = "select * from TransactionFiles where TransactionFileCode = ? and TransactionFileEmisCode = ?"
    getSystemRows(sql, resetTransactionCategory, resetEmisNumber)
    If dsSystem.Tables(0).Rows.Count > 0 Then
      ' A null stored sequence number makes CInt throw here.
      Dim resetValue As Integer = CInt(dsSystem.Tables(0).Rows(0).Item("TransactionFileSeqNo"))
      ' Steps back one but never below zero: 5 becomes 4, and 0 stays 0. The file name is cleared
      ' either way.
      If resetValue > 0 Then
        resetValue = resetValue - 1
      End If
      dsSystem.Tables(0).Rows(0).Item("TransactionFileName") = ""
      dsSystem.Tables(0).Rows(0).Item("TransactionFileSeqNo") = resetValue

      daSystem.UpdateCommand = New OleDbCommand("update TransactionFiles set TransactionFileName = @fileName, TransactionFileSeqNo = @fileSeqNo where TransactionFileID = @fileTxID")
      ' open the connection if it not open
      If dbSystemConnection.State <> ConnectionState.Open Then dbSystemConnection.Open()
      ' assign connection to command's connection
      daSystem.UpdateCommand.Connection = dbSystemConnection
      ' update the command's parameters based on the retrieved dataset row
      daSystem.UpdateCommand.Parameters.Add("@fileName", OleDbType.VarChar).Value = ""
      daSystem.UpdateCommand.Parameters.Add("@fileSeqNo", OleDbType.Integer).Value = resetValue

      Dim tmpObj As Object = dsSystem.Tables(0).Rows(0).Item("TransactionFileID")
      daSystem.UpdateCommand.Parameters.Add("@fileTxID", OleDbType.Integer).Value = tmpObj
      ' update the dataset back to the data source
      daSystem.Update(dsSystem)
      ' release the data adapter update command
      daSystem.UpdateCommand.Parameters.Clear()
      daSystem.UpdateCommand.Dispose()
    End If
  End Sub

  Private Sub getSequenceNumber(ByVal transactionCategoryId As String)
    ' based on provided file type, this function will determine and increment the latest sequence value
    sequenceNumber = ""

    sql = "select * from TransactionFiles where TransactionFileCode = ? and TransactionFileEmisCode = ?"
    getSystemRows(sql, transactionCategoryId, emisNumber)
    If dsSystem.Tables(0).Rows.Count > 0 Then
      ' if row exists
      ' get the sequence number and file name if it exists
      ' increment it by one and put it into the dataset

      Dim tfSeqNo As Object = dsSystem.Tables(0).Rows(0).Item("TransactionFileSeqNo")
      ' A null sequence number leaves sequenceNumber empty and writes nothing. The empty string is
      ' the only sign of this to the caller.
      If tfSeqNo Is Nothing Or tfSeqNo Is DBNull.Value Then
        Exit Sub
      End If
      ' tfSeqNo is an Object, so the add is late bound. A stored 5 gives 6, which is saved and
      ' returned as "6".
      tfSeqNo = tfSeqNo + 1
      sequenceNumber = CStr(tfSeqNo)
      ' The current fileName field is saved with the new number, so it has to be set before this
      ' call.
      dsSystem.Tables(0).Rows(0).Item("TransactionFileName") = fileName
      dsSystem.Tables(0).Rows(0).Item("TransactionFileSeqNo") = tfSeqNo


      ' update data source with new version row from data set
      daSystem.UpdateCommand = New OleDbCommand("update TransactionFiles set TransactionFileName = @fileName, TransactionFileSeqNo = @fileSeqNo where TransactionFileID = @fileTxID")
      ' open the connection if it not open
      If dbSystemConnection.State <> ConnectionState.Open Then dbSystemConnection.Open()
      ' assign connection to command's connection
      daSystem.UpdateCommand.Connection = dbSystemConnection

      ' update the command's parameters based on the retrieved dataset row

      daSystem.UpdateCommand.Parameters.Add("@fileName", OleDbType.VarChar).Value = fileName
      daSystem.UpdateCommand.Parameters.Add("@fileSeqNo", OleDbType.Integer).Value = tfSeqNo

      Dim tmpObj As Object = dsSystem.Tables(0).Rows(0).Item("TransactionFileID")
      daSystem.UpdateCommand.Parameters.Add("@fileTxID", OleDbType.Integer).Value = tmpObj
      ' update the dataset back to the data source
      daSystem.Update(dsSystem)

      ' release the data adapter update command
      daSystem.UpdateCommand.Parameters.Clear()
      daSystem.UpdateCommand.Dispose()
    Else
      ' if row does not exist
      ' create one and put in emis code and identify code
      ' set the file name to the file name and set the sequence number to one
      daSystem.InsertCommand = New OleDbCommand("insert into TransactionFiles (TransactionFileEmisCode, TransactionFileCode, TransactionFileName, TransactionFileSeqNo) values (@fileEmisCode, @fileCode, @fileName, @fileSeqNo)")
      ' open the connection if it not open
      If dbSystemConnection.State <> ConnectionState.Open Then dbSystemConnection.Open()
      Dim tmpRows As Integer
      Dim tmpRow As DataRow = dsSystem.Tables(0).NewRow()
      daSystem.InsertCommand.Connection = dbSystemConnection
      ' update the command's parameters based on the retrieved dataset row
      daSystem.InsertCommand.Parameters.Add("@fileEmisCode", OleDbType.VarChar).Value = emisNumber
      tmpRow("TransactionFileEmisCode") = emisNumber
      daSystem.InsertCommand.Parameters.Add("@fileCode", OleDbType.VarChar).Value = transactionCategoryId
      tmpRow("TransactionFileCode") = transactionCategoryId
      daSystem.InsertCommand.Parameters.Add("@fileName", OleDbType.VarChar).Value = fileName
      tmpRow("TransactionFileName") = fileName
      ' A category seen for the first time for this EMIS number starts at 1.
      daSystem.InsertCommand.Parameters.Add("@fileSeqNo", OleDbType.Integer).Value = 1
      tmpRow("TransactionFileSeqNo") = 1
      sequenceNumber = "1"
      ' The insert runs straight on the connection, so dsSystem does not gain the new row.
      tmpRows = daSystem.InsertCommand.ExecuteNonQuery()
      ' release the data adapter insert command
      daSystem.InsertCommand.Parameters.Clear()
      daSystem.InsertCommand.Dispose()
    End If
  End Sub

  '----------------------------------------------------------------------------------------------------------
  '
  '   VALIDATE NATIONAL ID
  '
  '----------------------------------------------------------------------------------------------------------

  Private Function isValidNationalId(ByVal nationalIdNumber As String) As Boolean
    ' void value
    If nationalIdNumber Is Nothing Then
      Return False
    End If
    If nationalIdNumber.Trim().Equals("") Then
      Return False
    End If
    Try
      Dim idNumber As Integer
      ' Each trimmed character is converted by CInt on its own. Any character it cannot convert
      ' throws, and the catch returns False. The converted value is discarded.
      For indx = 0 To nationalIdNumber.Trim().Length - 1
        idNumber = CInt(nationalIdNumber.Trim().Substring(indx, 1))
      Next
    Catch
      Return False
    End Try

    ' is a 13 digit number
    If nationalIdNumber.Trim().Length <> 13 Then
      ' The length is tested on the trimmed text, so leading and trailing spaces are still
      ' accepted.
      Return False
    End If
    ' contains only digits -- checked in a previous stage

    'for all 13 digits, starting at the first digit (position 1), 
    'multiply each odd numbered digit by 1,  
    'and each even numbered digit by  2.
    'i.e. only the values in the even numbered positions are doubled.
    Dim oddEvenIndx = 1
    Dim operandVal As Integer
    Dim digitSum As Integer = 0
    Dim quotient, remainder As Integer
    For indx = 0 To nationalIdNumber.Trim().Length - 1
      operandVal = CInt(nationalIdNumber.Trim().Substring(indx, 1))
      ' DivRem of the zero-based index by 2 leaves 1 for indexes 1, 3 … 11, which are positions 2
      ' to 12 counted from one, so only those six digits are doubled. The last digit, at index 12,
      ' is never doubled.
      quotient = Math.DivRem(indx, 2, remainder)
      If remainder = oddEvenIndx Then
        operandVal = operandVal * 2
      End If
      ' for step 3
      ' if the resulting value is greater than 9   i.e. 10 - 18   then - 9
      If operandVal > 9 Then
        ' Only a doubled digit can exceed 9. Subtracting 9 gives the sum of its two digits, e.g. 7
        ' doubled is 14, and 14 - 9 = 5 = 1 + 4.
        operandVal = operandVal - 9
      End If
      ' accumulate values
      digitSum = digitSum + operandVal
    Next
    ' a sum of zero is not valid
    If digitSum = 0 Then
      ' Thirteen zeros would otherwise pass, since 0 divides by 10.
      Return False
    End If
    ' Ensure resultant value is divisible by 10 without leaving a remainder
    quotient = Math.DivRem(digitSum, 10, remainder)
    ' Thirteen terms of at most 9 keep the sum at most 117, so it cannot overflow. A sum of 40
    ' passes and a sum of 43 fails.
    If remainder = 0 Then
      Return True
    End If
    Return False
  End Function
  ''' <summary>
  ''' Corrects the address data for a school
  ''' </summary>
  ''' <param name="rowIndex">index of the school row in the dataset</param>
  Private Sub correctSchoolRow(ByVal rowIndex As Integer)
    ' correct school
    Dim tmpObject As Object = ds.Tables(0).Rows(rowIndex).Item("Address1")
    Dim tmpString As String
    If (tmpObject Is Nothing Or tmpObject Is DBNull.Value) Then
      tmpString = ""
    Else
      ' Trim runs before the replace, so spaces beside an inner break stay. A lone line feed is
      ' not removed.
      tmpString = tmpObject.ToString.Trim.Replace(vbCrLf, "").Replace(vbCr, "")
      ' Trim already dropped line breaks at the ends, so a shorter result here means a break
      ' inside the text was removed.
      If (tmpObject.ToString.Trim.Length > tmpString.Length) Then
        ' writestream must already be open when this runs.
        writestream.WriteLine("ADJUSTED FOR UPLOAD " & "Carriage return and line feed characters removed from Address line 1 (EMIS number = " & emisNumber & ")")
      End If
    End If
    If (Not tmpString.Equals("")) Then
      ' Longer values keep their first 50 characters, e.g. 63 becomes 50. The log quotes the
      ' original untrimmed value.
      If (tmpString.Length <= 50) Then
        ds.Tables(0).Rows(rowIndex).Item("Address1") = tmpString
      Else
        writestream.WriteLine("ADJUSTED FOR UPLOAD " & "The street number and name '" & tmpObject & "' is invalid: Readjust to a valid street number and name (EMIS number = " & emisNumber & ")")
        ds.Tables(0).Rows(rowIndex).Item("Address1") = tmpString.Substring(0, 50)
      End If
    Else
      writestream.WriteLine("WARNING FOR SA-SAMS " & "The street number and name is blank: Readjust to a non-blank street number and name (EMIS number = " & emisNumber & ")")
      ' A null or blank line is stored as an empty string and only warned about. The row itself is
      ' kept.
      ds.Tables(0).Rows(rowIndex).Item("Address1") = ""
    End If
    tmpObject = ds.Tables(0).Rows(rowIndex).Item("Address2")
    If (tmpObject Is Nothing Or tmpObject Is DBNull.Value) Then
      tmpString = ""
    Else
      tmpString = tmpObject.ToString.Trim.Replace(vbCrLf, "").Replace(vbCr, "")
      If (tmpObject.ToString.Trim.Length > tmpString.Length) Then
        writestream.WriteLine("ADJUSTED FOR UPLOAD " & "Carriage return and line feed characters removed from Address line 2 (EMIS number = " & emisNumber & ")")
      End If
    End If
    If (Not tmpString.Equals("")) Then
      If (tmpString.Length <= 50) Then
        ds.Tables(0).Rows(rowIndex).Item("Address2") = tmpString
      Else
        writestream.WriteLine("ADJUSTED FOR UPLOAD " & "The suburb name '" & tmpObject & "' is invalid: Readjust to a valid suburb name (EMIS number = " & emisNumber & ")")
        ds.Tables(0).Rows(rowIndex).Item("Address2") = tmpString.Substring(0, 50)
      End If
    Else
      writestream.WriteLine("WARNING FOR SA-SAMS " & "The suburb name is blank: Readjust to a non-blank suburb name (EMIS number = " & emisNumber & ")")
      ds.Tables(0).Rows(rowIndex).Item("Address2") = ""
    End If
    tmpObject = ds.Tables(0).Rows(rowIndex).Item("Address3")
    If (tmpObject Is Nothing Or tmpObject Is DBNull.Value) Then
      tmpString = ""
    Else
      tmpString = tmpObject.ToString.Trim.Replace(vbCrLf, "").Replace(vbCr, "")
      If (tmpObject.ToString.Trim.Length > tmpString.Length) Then
        writestream.WriteLine("ADJUSTED FOR UPLOAD " & "Carriage return and line feed characters removed from Address line 3 (EMIS number = " & emisNumber & ")")
      End If
    End If
    If (Not tmpString.Equals("")) Then
      If (tmpString.Length <= 50) Then
        ds.Tables(0).Rows(rowIndex).Item("Address3") = tmpString
      Else
        writestream.WriteLine("ADJUSTED FOR UPLOAD " & "The town/city name '" & tmpObject & "' is invalid: Readjust to a valid town/city name (EMIS number = " & emisNumber & ")")
        ds.Tables(0).Rows(rowIndex).Item("Address3") = tmpString.Substring(0, 50)
      End If
    Else
      writestream.WriteLine("WARNING FOR SA-SAMS " & "The town/city name is blank: Readjust to a non-blank town/city (EMIS number = " & emisNumber & ")")
      ds.Tables(0).Rows(rowIndex).Item("Address3") = ""
    End If
  End Sub

End Class
