''' <summary>
''' Records a learner's progression outcome for an academic year, with accession number, reason and,
''' optionally, grade and class name. The seven-argument constructor fills every field. The
''' five-argument one leaves _grade and _className as Nothing, so readers of Grade or ClassName must
''' allow for Nothing on objects built that way. The reason is exposed as ProgressionReason although
''' its field is _reasonForProgression. All values are strings with no checks.
''' </summary>
Public Class LearnerProgression
    Private _learnerID As String
    Private _academicYear As String
    Private _grade As String
    Private _progression As String
    Private _accessionNumber As String
    Private _reasonForProgression As String
    Private _className As String

    Public Property ClassName As String
        Get
            Return _className
        End Get
        Set(value As String)
            _className = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes _reasonForProgression, filled by the constructors' progressionReason
    ''' parameter.
    ''' </summary>
    Public Property ProgressionReason As String
        Get
            Return _reasonForProgression
        End Get
        Set(value As String)
            _reasonForProgression = value
        End Set
    End Property

    Public Sub New()

    End Sub
    ''' <summary>
    ''' grade and className come after progressionReason here, not beside academicYear as in the
    ''' field list, so positional callers must follow this order.
    ''' </summary>
    Public Sub New(learnerID As String, academicYear As String, progression As String, accessionNumber As String, progressionReason As String, grade As String, className As String)
        _learnerID = learnerID
        _academicYear = academicYear
        _progression = progression
        _accessionNumber = accessionNumber
        _reasonForProgression = progressionReason
        _grade = grade
        _className = className
    End Sub
    ''' <summary>
    ''' The first five parameters match the longer overload in name and order, so dropping the last
    ''' two arguments selects this overload and leaves grade and class name unset.
    ''' </summary>
    Public Sub New(learnerID As String, academicYear As String, progression As String, accessionNumber As String, progressionReason As String)
        _learnerID = learnerID
        _academicYear = academicYear
        _progression = progression
        _accessionNumber = accessionNumber
        _reasonForProgression = progressionReason
    End Sub
    Public Property AccessionNumber() As String
        Get
            Return _accessionNumber
        End Get
        Set(value As String)
            _accessionNumber = value
        End Set
    End Property
    ''' <summary>
    ''' The progression outcome is free text, and this class does not restrict it to any set of
    ''' values.
    ''' </summary>
    Public Property Progression() As String
        Get
            Return _progression
        End Get
        Set(value As String)
            _progression = value
        End Set
    End Property
    Public Property Grade() As String
        Get
            Return _grade
        End Get
        Set(value As String)
            _grade = value
        End Set
    End Property
    Public Property AcademicYear() As String
        Get
            Return _academicYear
        End Get
        Set(value As String)
            _academicYear = value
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
