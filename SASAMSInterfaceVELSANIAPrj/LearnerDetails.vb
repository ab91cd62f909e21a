''' <summary>
''' Carries one learner's identifying and placement details plus an incident type, all as strings.
''' The seven-argument constructor fills learner ID, accession number, first name, surname, ID
''' number, grade and incident type. It does not fill ClassName or EmisNumber, which stay Nothing
''' until set through their properties. Each property maps straight to one field with no checks.
''' </summary>
Public Class LearnerDetails

    Private _accessionNumber As String
    Private _learnerID As String
    Private _learnerFirstName As String
    Private _surname As String
    Private _grade As String
    Private _className As String
    Private _idNumber As String
    Private _emisNumber As String
    ''' <summary>
    ''' The incident type sits with the identity fields, so one instance pairs a learner with one
    ''' incident type.
    ''' </summary>
    Private _incidentType As String

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The parameter nationalIDNo is stored in _idNumber and read back through IDNumber, firstName
    ''' goes to LearnerFirstName, and accessionNumber goes to LearnerAccessionNumber.
    ''' </summary>
    Public Sub New(learnerId As String, accessionNumber As String, firstName As String, surname As String, nationalIDNo As String, grade As String, incidentType As String)
        _learnerID = learnerId
        _accessionNumber = accessionNumber
        _learnerFirstName = firstName
        _surname = surname
        _idNumber = nationalIDNo
        _grade = grade
        _incidentType = incidentType
    End Sub

    Public Property IncidentType As String
        Get
            Return _incidentType
        End Get
        Set(value As String)
            _incidentType = value
        End Set
    End Property
    ''' <summary>
    ''' Like ClassName, this is only filled through the property and is Nothing after either
    ''' constructor.
    ''' </summary>
    Public Property EmisNumber As String
        Get
            Return _emisNumber
        End Get
        Set(value As String)
            _emisNumber = value
        End Set
    End Property
    Public Property IDNumber As String
        Get
            Return _idNumber
        End Get
        Set(value As String)
            _idNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The constructors never set this field, so it is Nothing unless assigned here.
    ''' </summary>
    Public Property ClassName As String
        Get
            Return _className
        End Get
        Set(value As String)
            _className = value
        End Set
    End Property

    Public Property Grade As String
        Get
            Return _grade
        End Get
        Set(value As String)
            _grade = value
        End Set
    End Property

    Public Property Surname As String
        Get
            Return _surname
        End Get
        Set(value As String)
            _surname = value
        End Set
    End Property

    Public Property LearnerFirstName As String
        Get
            Return _learnerFirstName
        End Get
        Set(value As String)
            _learnerFirstName = value
        End Set
    End Property

    Public Property LearnerID As String
        Get
            Return _learnerID
        End Get
        Set(value As String)
            _learnerID = value
        End Set
    End Property

    ''' <summary>
    ''' The public name LearnerAccessionNumber differs from both the field _accessionNumber and the
    ''' constructor parameter accessionNumber.
    ''' </summary>
    Public Property LearnerAccessionNumber As String
        Get
            Return _accessionNumber
        End Get
        Set(value As String)
            _accessionNumber = value
        End Set
    End Property

End Class
