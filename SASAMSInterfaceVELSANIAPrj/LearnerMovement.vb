''' <summary>
''' Records a learner leaving as four strings: accession number, reason, date left and grade left.
''' The record is keyed by accession number rather than a learner ID. The date is exposed as
''' LearnerDateLeft although its field is _dateLeft. Values are stored without checks.
''' </summary>
Public Class LearnerMovement
    Private _learnerAccessionNo As String
    Private _reasonLeft As String
    Private _dateLeft As String
    Private _gradeLeft As String

    Public Property GradeLeft As String
        Get
            Return _gradeLeft
        End Get
        Set(value As String)
            _gradeLeft = value
        End Set
    End Property

    Public Property LearnerDateLeft As String
        Get
            Return _dateLeft
        End Get
        Set(value As String)
            _dateLeft = value
        End Set
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The order is accession number, reason, date, grade. Since all are strings, a swapped date
    ''' and reason compile and are stored as given.
    ''' </summary>
    Public Sub New(learnerAccessionNo As String, reasonLeft As String, dateLeft As String, gradeLeft As String)
        _learnerAccessionNo = learnerAccessionNo
        _reasonLeft = reasonLeft
        _dateLeft = dateLeft
        _gradeLeft = gradeLeft
    End Sub
    Public Property ReasonLeft() As String
        Get
            Return _reasonLeft
        End Get
        Set(value As String)
            _reasonLeft = value
        End Set
    End Property
    Public Property LearnerAccessionNo() As String
        Get
            Return _learnerAccessionNo
        End Get
        Set(value As String)
            _learnerAccessionNo = value
        End Set
    End Property
End Class
