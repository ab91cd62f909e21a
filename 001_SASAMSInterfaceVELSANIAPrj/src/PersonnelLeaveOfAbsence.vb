Public Class PersonnelLeaveOfAbsence
    Public Sub New()
    End Sub
    Public Sub New(ParamArray v() As String)
    End Sub
    Public Property EndDate As String
    Public Property LeaveComments As String
    Public Property LeaveDays As String
    Public Property LeaveType As String
    Public Property LeaveYear As String
    Public Property LinkID As String
    Public Property PersonnelType As String
    Public Property StartDate As String
End Class
