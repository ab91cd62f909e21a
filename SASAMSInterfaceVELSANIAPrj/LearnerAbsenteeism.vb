''' <summary>
''' Records one absence for a learner as three strings: learner ID, date absent and reason. Values
''' come from the three-argument constructor or from the properties after the empty one, and none
''' are checked or converted.
''' </summary>
Public Class LearnerAbsenteeism
    Private _learnerID As String
    Private _dateAbsent As String
    Private _reason As String

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The parameters follow the field order: learner ID, date, reason.
    ''' </summary>
    Public Sub New(learnerID As String, dateAbsent As String, reason As String)
        _learnerID = learnerID
        _dateAbsent = dateAbsent
        _reason = reason
    End Sub
    Public Property Reason() As String
        Get
            Return _reason
        End Get
        Set(value As String)
            _reason = value
        End Set
    End Property
    ''' <summary>
    ''' The date stays in the text form it was given, so comparisons between absences are character
    ''' comparisons.
    ''' </summary>
    Public Property DateAbsent() As String
        Get
            Return _dateAbsent
        End Get
        Set(value As String)
            _dateAbsent = value
        End Set
    End Property
    Public Property LearnerID() As String
        Get
            Return _learnerID
        End Get
        Set(value As String)
            _learnerID = value
        End Set
    End Property
End Class
