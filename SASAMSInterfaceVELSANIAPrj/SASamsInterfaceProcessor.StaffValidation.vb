' Cleans one staff row of the first table in ds in place and logs a warning line to writestream
' for each field that fails its check; ds must already hold the row and writestream must be open.
' A display name built from FName and SName is used only in those warnings. DateJoined and
' BirthDate are trimmed and checked by shape, and IDNumber has its separators removed before
' isValidNationalId is called. For every checked field, the cleaned value is written back whether
' or not the check passes, so only the log records a failure.
Imports System.IO

Partial Public Class SASamsInterfaceProcessor

    Private Sub correctStaffRow(ByVal rowIndex As Integer)
        'DESCRIPTION:
        ' Ensures that values of d/m/y-type fields are of the correct format and within reasonable limits
        Dim tempDate As String
        Dim staffName As String

        'Check and correct staff name
        Dim tempName = ds.Tables(0).Rows(rowIndex).Item("FName")
        ' Nothing and DBNull both count as no first name.
        If tempName Is Nothing Or tempName Is DBNull.Value Then
            staffName = ""
        Else
            staffName = CStr(tempName)
        End If

        tempName = ds.Tables(0).Rows(rowIndex).Item("SName")
        If tempName Is Nothing Or tempName Is DBNull.Value Then
            ' With no surname the name stays as the first name alone, while a surname with no
            ' first name gives a leading space, e.g. " Smith".
            staffName = "" & staffName
        Else
            staffName = CStr(staffName & " " & tempName)
        End If

        'Check, and correct "DateJoined/Date Joined at School"
        Dim dt = ds.Tables(0).Rows(rowIndex).Item("DateJoined")
        If dt Is Nothing Or dt Is DBNull.Value Then
            tempDate = ""
        Else
            tempDate = dt.ToString().Trim()
        End If
        If Not tempDate.Equals("") Then
            ' Accepts only the yyyy/mm/dd shape, e.g. "2015/01/20": length 10, first slash at 4,
            ' next at 7, and LastIndexOf 7 rules out a third slash. "2015-01-20" fails.
            If tempDate.Length = 10 AndAlso
         tempDate.IndexOf("/", 0) = 4 AndAlso
         tempDate.IndexOf("/", 5) = 7 AndAlso
         tempDate.LastIndexOf("/") = 7 Then
                ds.Tables(0).Rows(rowIndex).Item("DateJoined") = tempDate
            Else
                ' The warning quotes the untrimmed original value from the cell.
                writestream.WriteLine("WARNING FOR SA-SAMS The educator registration date '" _
                        & dt _
                        & "' is invalid: Readjust to a valid date (educator name = " & staffName & ")")
                ds.Tables(0).Rows(rowIndex).Item("DateJoined") = tempDate
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The educator registration date '" _
                    & dt _
                    & "' is blank: Readjust to a valid date (educator name = " & staffName & ")")
            ds.Tables(0).Rows(rowIndex).Item("DateJoined") = ""
        End If

        'Check, and correct "DOB/Date Of Birth"
        dt = ds.Tables(0).Rows(rowIndex).Item("BirthDate")
        If dt Is Nothing Or dt Is DBNull.Value Then
            tempDate = ""
        Else
            tempDate = dt.ToString().Trim()
        End If
        If Not tempDate.Equals("") Then
            ' Only the length is tested, so any eight characters, such as "19800115" or
            ' "abcdefgh", pass.
            If tempDate.Length = 8 Then
                ds.Tables(0).Rows(rowIndex).Item("BirthDate") = tempDate
            Else
                writestream.WriteLine("WARNING FOR SA-SAMS The educator birth date '" _
                      & dt _
                      & "' is invalid: Readjust to a valid date (educator name = " & staffName & ")")
                ds.Tables(0).Rows(rowIndex).Item("BirthDate") = tempDate
            End If
        Else
            writestream.WriteLine("WARNING FOR SA-SAMS The educator birth date '" _
                      & dt _
                      & "' is blank: Readjust to a valid date (educator name = " & staffName & ")")
            ds.Tables(0).Rows(rowIndex).Item("BirthDate") = ""
        End If

        'Check and correct national ID number
        Dim d = ds.Tables(0).Rows(rowIndex).Item("IDNumber")
        Dim tempId As String
        If d Is Nothing Or d Is DBNull.Value Then
            tempId = ""
        Else
            ' Spaces, dashes, slashes, dots and underscores are removed, e.g. "123 456-789.0"
            ' becomes "1234567890".
            tempId = d.ToString().Trim().Replace(" ", "")
            tempId = tempId.Replace("-", "").Replace("/", "")
            tempId = tempId.Replace(".", "").Replace("_", "")
        End If
        'check if it is RSA id number then good
        If Not tempId.Equals("") Then
            If isValidNationalId(tempId) Then
                ds.Tables(0).Rows(rowIndex).Item("IDNumber") = tempId
            Else
                writestream.WriteLine("WARNING FOR SA-SAMS The national ID number '" _
                                      & d _
                                      & "' is invalid: Readjust to a valid value for SA citizens (educator name = " & staffName & ")")
                ' The stripped value is saved even though it failed validation.
                ds.Tables(0).Rows(rowIndex).Item("IDNumber") = tempId
            End If
        Else
            ' Blank here also covers a value made only of separators, such as "--".
            writestream.WriteLine("WARNING FOR SA-SAMS The national ID number  is blank: Readjust to a valid value (educator name = " & staffName & ")")
            ds.Tables(0).Rows(rowIndex).Item("IDNumber") = ""
        End If
    End Sub
End Class
