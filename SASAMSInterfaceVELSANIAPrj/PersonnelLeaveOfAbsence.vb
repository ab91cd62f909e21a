''' <summary>
''' One leave entry for an educator or staff member. The dates are text in yyyyMMdd form, or
''' empty, and every other value is stored as given.
''' </summary>
Public Class PersonnelLeaveOfAbsence

    Private _linkID As String
    Private _personnelType As String
    Private _startDate As String
    Private _endDate As String
    Private _leaveDays As String
    Private _leaveType As String
    Private _leaveYear As String
    Private _leaveComments As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The database id of the educator or staff member the leave belongs to.
    ''' </summary>
    Public Property LinkID As String
        Get
            Return _linkID
        End Get
        Set(value As String)
            _linkID = value
        End Set
    End Property
    ''' <summary>
    ''' The personnel category text, "Educator" or "Staff".
    ''' </summary>
    Public Property PersonnelType As String
        Get
            Return _personnelType
        End Get
        Set(value As String)
            _personnelType = value
        End Set
    End Property

    Public Property StartDate As String
        Get
            Return _startDate
        End Get
        Set(value As String)
            _startDate = value
        End Set
    End Property

    Public Property EndDate As String
        Get
            Return _endDate
        End Get
        Set(value As String)
            _endDate = value
        End Set
    End Property

    Public Property LeaveDays As String
        Get
            Return _leaveDays
        End Get
        Set(value As String)
            _leaveDays = value
        End Set
    End Property

    Public Property LeaveType As String
        Get
            Return _leaveType
        End Get
        Set(value As String)
            _leaveType = value
        End Set
    End Property

    Public Property LeaveYear As String
        Get
            Return _leaveYear
        End Get
        Set(value As String)
            _leaveYear = value
        End Set
    End Property

    Public Property LeaveComments As String
        Get
            Return _leaveComments
        End Get
        Set(value As String)
            _leaveComments = value
        End Set
    End Property

End Class
