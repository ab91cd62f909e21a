''' <summary>
''' Links a learner ID to a subject ID and a LuritsCode, all strings. The two-argument constructor
''' omits the subject, which leaves SubjectID Nothing until it is set.
''' </summary>
Public Class LearnerSubjects
    Private _subjectID As String
    Private _learnerID As String
    Private _luritsCode As String

    Public Sub New()

    End Sub
    ''' <summary>
    ''' In this overload the first argument is the subject; in the two-argument overload the first
    ''' argument is the learner, so moving between the overloads changes what position one means.
    ''' </summary>
    Public Sub New(subjectID As String, learnerID As String, luritsCode As String)
        _subjectID = subjectID
        _learnerID = learnerID
        _luritsCode = luritsCode
    End Sub
    ''' <summary>
    ''' SubjectID stays Nothing after this constructor.
    ''' </summary>
    Public Sub New(learnerID As String, luritsCode As String)
        _learnerID = learnerID
        _luritsCode = luritsCode
    End Sub
    Public Property LuritsCode() As String
        Get
            Return _luritsCode
        End Get
        Set(value As String)
            _luritsCode = value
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
    Public Property SubjectID() As String
        Get
            Return _subjectID
        End Get
        Set(value As String)
            _subjectID = value
        End Set
    End Property
End Class
