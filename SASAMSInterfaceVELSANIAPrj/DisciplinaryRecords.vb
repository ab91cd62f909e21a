''' <summary>
''' Holds one disciplinary entry for a learner as thirteen string values. They are filled either
''' through the thirteen-argument constructor or by setting properties after the empty constructor.
''' Each property reads or writes one private field with no parsing or checking, so dates, codes and
''' the demerit keep whatever text form the caller supplies. Any field not assigned stays Nothing.
''' </summary>
Public Class DisciplinaryRecords
    Private _learnerID As String
    Private _levelOfMisconduct As String
    Private _misconductCode As String
    ''' <summary>
    ''' The demerit is kept as text, so code that adds or compares demerits must convert it to a
    ''' number first.
    ''' </summary>
    Private _demerit As String
    Private _actionCode As String
    Private _disciplinedBy As String
    Private _authorisedBy As String
    Private _agency As String
    Private _suspension As String
    ''' <summary>
    ''' Both dates are plain strings, so comparing them compares characters, not calendar values:
    ''' "9/1" sorts after "10/1" because '9' is greater than '1'.
    ''' </summary>
    Private _misconductDate As String
    Private _expulsionDate As String
    Private _disciplineOption As String
    ''' <summary>
    ''' This field is exposed through the property named Comments, not ActionComments, so a search
    ''' for the field's name will not find the public member.
    ''' </summary>
    Private _actionComments As String

    ''' <summary>
    ''' Reads and writes _actionComments, which the constructor fills from its last parameter,
    ''' actionComments.
    ''' </summary>
    Public Property Comments() As String
        Get
            Return _actionComments
        End Get
        Set(ByVal value As String)
            _actionComments = value
        End Set
    End Property

    Public Property DisciplineOption As String
        Get
            Return _disciplineOption
        End Get
        Set(value As String)
            _disciplineOption = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field Nothing until the matching property is set.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' The parameter order differs from the field order. misconductCode comes ninth, after
    ''' suspension, and expulsionDate comes before misconductDate, so positional calls must follow
    ''' this signature rather than the field list. Because every parameter is a String, swapping two
    ''' arguments still compiles and stores each value in the wrong field.
    ''' </summary>
    Public Sub New(learnerID As String, levelOfMisconduct As String, demerit As String, actionCode As String, disciplinedBy As String, authorisedBy As String, agency As String, suspension As String, misconductCode As String, expulsionDate As String, ByVal misconductDate As String, ByVal disciplineOption As String, ByVal actionComments As String)
        _learnerID = learnerID
        _levelOfMisconduct = levelOfMisconduct
        _demerit = demerit
        _actionCode = actionCode
        _disciplinedBy = disciplinedBy
        _authorisedBy = authorisedBy
        _agency = agency
        _suspension = suspension
        _misconductCode = misconductCode
        _misconductDate = misconductDate
        _expulsionDate = expulsionDate

        ' disciplineOption and actionComments, the last two parameters, are read back through
        ' DisciplineOption and Comments.
        _disciplineOption = disciplineOption
        _actionComments = actionComments
    End Sub
    Public Property ExpulsionDate() As String
        Get
            Return _expulsionDate
        End Get
        Set(value As String)
            _expulsionDate = value
        End Set
    End Property
    Public Property MisconductDate() As String
        Get
            Return _misconductDate
        End Get
        Set(value As String)
            _misconductDate = value
        End Set
    End Property
    ''' <summary>
    ''' Suspension is stored as given, so a yes/no flag, a code or a duration would all be accepted
    ''' unchanged.
    ''' </summary>
    Public Property Suspension() As String
        Get
            Return _suspension
        End Get
        Set(value As String)
            _suspension = value
        End Set
    End Property
    Public Property Agency() As String
        Get
            Return _agency
        End Get
        Set(value As String)
            _agency = value
        End Set
    End Property
    Public Property AuthorisedBy() As String
        Get
            Return _authorisedBy
        End Get
        Set(value As String)
            _authorisedBy = value
        End Set
    End Property
    Public Property DisciplinedBy() As String
        Get
            Return _disciplinedBy
        End Get
        Set(value As String)
            _disciplinedBy = value
        End Set
    End Property
    Public Property ActionCode() As String
        Get
            Return _actionCode
        End Get
        Set(value As String)
            _actionCode = value
        End Set
    End Property
    Public Property Demerit() As String
        Get
            Return _demerit
        End Get
        Set(value As String)
            _demerit = value
        End Set
    End Property
    Public Property MisconductCode() As String
        Get
            Return _misconductCode
        End Get
        Set(value As String)
            _misconductCode = value
        End Set
    End Property
    Public Property LevelOfMisconduct() As String
        Get
            Return _levelOfMisconduct
        End Get
        Set(value As String)
            _levelOfMisconduct = value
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
