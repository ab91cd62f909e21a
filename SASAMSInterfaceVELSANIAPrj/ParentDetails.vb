''' <summary>
''' A parent or guardian as read from the school database. Every value is text and is stored as
''' given; mapping to export codes happens where the values are written.
''' </summary>
Public Class ParentDetails

    Private _parentID As String
    Private _learnerID As String
    Private _incidentType As String
    Private _title As String
    Private _parentName As String
    Private _parentSurname As String
    Private _initials As String
    Private _gender As String
    Private _race As String
    Private _homeLanguage As String
    Private _parentIDNumber As String
    Private _relationShip As String
    Private _maritalStatus As String
    Private _firstTelephoneCode As String
    Private _firstTelephoneNumber As String
    Private _secondTelephoneCode As String
    Private _secondTelephoneNumber As String
    Private _thirdTelephoneCode As String
    Private _thirdTelephoneNumber As String
    Private _emailAddress As String
    Private _streetAddressLineOne As String
    Private _streetAddressLineTwo As String
    Private _streetAddressLineThree As String
    Private _streetCode As String
    Private _postalAddressOne As String
    Private _postalAddressTwo As String
    Private _postalAddressThree As String
    Private _postalCode As String

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Used for parents named on a serious incident. Only the id, names, ID number and incident
    ''' type are set; every other value stays Nothing until assigned.
    ''' </summary>
    Public Sub New(parentID As String, firstName As String, surname As String, idNumber As String, incidentType As String)
        _parentID = parentID
        _parentName = firstName
        _parentSurname = surname
        _parentIDNumber = idNumber
        _incidentType = incidentType
    End Sub

    Public Property ParentID As String
        Get
            Return _parentID
        End Get
        Set(value As String)
            _parentID = value
        End Set
    End Property

    ''' <summary>
    ''' The learner this entry links the parent to. It is only set by the bulk load; the
    ''' incident constructor leaves it Nothing.
    ''' </summary>
    Public Property LearnerID As String
        Get
            Return _learnerID
        End Get
        Set(value As String)
            _learnerID = value
        End Set
    End Property

    ''' <summary>
    ''' "comp" or "perp" for a parent named on a serious incident. The bulk load leaves it
    ''' Nothing.
    ''' </summary>
    Public Property IncidentType As String
        Get
            Return _incidentType
        End Get
        Set(value As String)
            _incidentType = value
        End Set
    End Property

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            _title = value
        End Set
    End Property

    Public Property ParentName As String
        Get
            Return _parentName
        End Get
        Set(value As String)
            _parentName = value
        End Set
    End Property

    Public Property ParentSurname As String
        Get
            Return _parentSurname
        End Get
        Set(value As String)
            _parentSurname = value
        End Set
    End Property

    Public Property Initials As String
        Get
            Return _initials
        End Get
        Set(value As String)
            _initials = value
        End Set
    End Property

    Public Property Gender As String
        Get
            Return _gender
        End Get
        Set(value As String)
            _gender = value
        End Set
    End Property

    Public Property Race As String
        Get
            Return _race
        End Get
        Set(value As String)
            _race = value
        End Set
    End Property

    Public Property HomeLanguage As String
        Get
            Return _homeLanguage
        End Get
        Set(value As String)
            _homeLanguage = value
        End Set
    End Property

    Public Property ParentIDNumber As String
        Get
            Return _parentIDNumber
        End Get
        Set(value As String)
            _parentIDNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The relationship to the learner as stored in the school database, before it is mapped
    ''' to an export code.
    ''' </summary>
    Public Property RelationShip As String
        Get
            Return _relationShip
        End Get
        Set(value As String)
            _relationShip = value
        End Set
    End Property

    ''' <summary>
    ''' The marital status as stored in the school database, before it is mapped to an export
    ''' code.
    ''' </summary>
    Public Property MaritalStatus As String
        Get
            Return _maritalStatus
        End Get
        Set(value As String)
            _maritalStatus = value
        End Set
    End Property

    ''' <summary>
    ''' The first pair is the home telephone, the second the work telephone and the third the
    ''' cellphone.
    ''' </summary>
    Public Property FirstTelephoneCode As String
        Get
            Return _firstTelephoneCode
        End Get
        Set(value As String)
            _firstTelephoneCode = value
        End Set
    End Property

    Public Property FirstTelephoneNumber As String
        Get
            Return _firstTelephoneNumber
        End Get
        Set(value As String)
            _firstTelephoneNumber = value
        End Set
    End Property

    Public Property SecondTelephoneCode As String
        Get
            Return _secondTelephoneCode
        End Get
        Set(value As String)
            _secondTelephoneCode = value
        End Set
    End Property

    Public Property SecondTelephoneNumber As String
        Get
            Return _secondTelephoneNumber
        End Get
        Set(value As String)
            _secondTelephoneNumber = value
        End Set
    End Property

    Public Property ThirdTelephoneCode As String
        Get
            Return _thirdTelephoneCode
        End Get
        Set(value As String)
            _thirdTelephoneCode = value
        End Set
    End Property

    Public Property ThirdTelephoneNumber As String
        Get
            Return _thirdTelephoneNumber
        End Get
        Set(value As String)
            _thirdTelephoneNumber = value
        End Set
    End Property

    Public Property EmailAddress As String
        Get
            Return _emailAddress
        End Get
        Set(value As String)
            _emailAddress = value
        End Set
    End Property

    Public Property StreetAddressLineOne As String
        Get
            Return _streetAddressLineOne
        End Get
        Set(value As String)
            _streetAddressLineOne = value
        End Set
    End Property

    Public Property StreetAddressLineTwo As String
        Get
            Return _streetAddressLineTwo
        End Get
        Set(value As String)
            _streetAddressLineTwo = value
        End Set
    End Property

    Public Property StreetAddressLineThree As String
        Get
            Return _streetAddressLineThree
        End Get
        Set(value As String)
            _streetAddressLineThree = value
        End Set
    End Property

    Public Property StreetCode As String
        Get
            Return _streetCode
        End Get
        Set(value As String)
            _streetCode = value
        End Set
    End Property

    Public Property PostalAddressOne As String
        Get
            Return _postalAddressOne
        End Get
        Set(value As String)
            _postalAddressOne = value
        End Set
    End Property

    Public Property PostalAddressTwo As String
        Get
            Return _postalAddressTwo
        End Get
        Set(value As String)
            _postalAddressTwo = value
        End Set
    End Property

    Public Property PostalAddressThree As String
        Get
            Return _postalAddressThree
        End Get
        Set(value As String)
            _postalAddressThree = value
        End Set
    End Property

    Public Property PostalCode As String
        Get
            Return _postalCode
        End Get
        Set(value As String)
            _postalCode = value
        End Set
    End Property

End Class
