''' <summary>
''' Holds one mark record for a learner in a subject as strings: overall mark, symbol, exam mark,
''' the CASS value and a cycle number. Values come from the seven-argument constructor or from
''' properties after the empty one, and no property converts or validates its value.
''' </summary>
Public Class LearnerSBAMarks
    Private _learnerID As String
    Private _subjectCode As String
    ''' <summary>
    ''' Marks are text, so "72" and "72.0" are distinct, and totals or averages need conversion
    ''' first.
    ''' </summary>
    Private _mark As String
    Private _symbol As String
    Private _examMark As String
    Private _cass As String
    Private _cycleNumber As String

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The signature takes symbol before mark, the reverse of the field order, but the body assigns
    ''' each by name. So New(id, code, "B", "72", ...) gives Symbol "B" and Mark "72", and
    ''' positional callers must follow the signature.
    ''' </summary>
    Public Sub New(learnerID As String, subjectCode As String, symbol As String, mark As String, examMark As String, cass As String, cycleNumber As String)
        _learnerID = learnerID
        _subjectCode = subjectCode
        _mark = mark
        _examMark = examMark
        _symbol = symbol
        _cass = cass
        _cycleNumber = cycleNumber
    End Sub
    ''' <summary>
    ''' The cycle number is text, so "1" and "01" are treated as different cycles.
    ''' </summary>
    Public Property CycleNumber() As String
        Get
            Return _cycleNumber
        End Get
        Set(value As String)
            _cycleNumber = value
        End Set
    End Property
    Public Property CASS() As String
        Get
            Return _cass
        End Get
        Set(value As String)
            _cass = value
        End Set
    End Property
    Public Property ExamMark() As String
        Get
            Return _examMark
        End Get
        Set(value As String)
            _examMark = value
        End Set
    End Property
    Public Property Symbol() As String
        Get
            Return _symbol
        End Get
        Set(value As String)
            _symbol = value
        End Set
    End Property
    Public Property Mark() As String
        Get
            Return _mark
        End Get
        Set(value As String)
            _mark = value
        End Set
    End Property
    Public Property SubjectCode() As String
        Get
            Return _subjectCode
        End Get
        Set(value As String)
            _subjectCode = value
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
