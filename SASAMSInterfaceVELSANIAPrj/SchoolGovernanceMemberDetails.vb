''' <summary>
''' Holds one school governance member record as plain strings, with no validation or conversion.
''' Dates such as DateElected, TermEnds and DateResigned are kept exactly as given, so callers must
''' parse them. A record can be created empty and filled through its properties, or filled in one
''' step with the nine-argument constructor. Some property names differ from their fields: GovType
''' reads _governmentType and EdLevel reads _educationLevel.
''' </summary>
Public Class SchoolGovernanceMemberDetails

    ''' <summary>
    ''' Every field is Nothing until it is assigned, whether by the constructor or by a setter.
    ''' </summary>
    Private _governmentType As String
    Private _membershipStatus As String
    Private _capacity As String
    Private _dateElected As String
    Private _typeOfmember As String
    Private _termEnds As String
    Private _educationLevel As String
    Private _memberID As String
    Private _govMemberShipID As String
    Private _dateResigned As String
    ''' <summary>
    ''' Exposes _govMemberShipID; the field's casing differs only in the capital S.
    ''' </summary>
    Public Property GovMembershipID As String
        Get
            Return _govMemberShipID
        End Get
        Set(ByVal value As String)
            _govMemberShipID = value
        End Set
    End Property
    Public Property MemberID As String
        Get
            Return _memberID
        End Get
        Set(ByVal value As String)
            _memberID = value
        End Set
    End Property
    Public Property DateResigned As String
        Get
            Return _dateResigned
        End Get
        Set(ByVal value As String)
            _dateResigned = value
        End Set
    End Property
    Public Property EdLevel As String
        Get
            Return _educationLevel
        End Get
        Set(ByVal value As String)
            _educationLevel = value
        End Set
    End Property
    Public Property TermEnds As String
        Get
            Return _termEnds
        End Get
        Set(ByVal value As String)
            _termEnds = value
        End Set
    End Property

    ''' <summary>
    ''' Arguments are positional and all are String, so swapping two of them, such as memberID and
    ''' governmentType, compiles without warning and stores the wrong values. The constructor has no
    ''' argument for TypeOfMember; set that property after construction.
    ''' </summary>
    Public Sub New(ByVal govmembershipID As String, ByVal governmentType As String, ByVal memberID As String,
                   ByVal membershipStatus As String, ByVal capacity As String, ByVal dateElected As String,
                   ByVal termEnds As String, ByVal educationLevel As String, ByVal dateResigned As String)

        _govMemberShipID = govmembershipID
        _memberID = memberID
        _governmentType = governmentType
        _membershipStatus = membershipStatus
        _capacity = capacity
        _dateElected = dateElected
        _typeOfmember = TypeOfMember
        _termEnds = termEnds
        _educationLevel = educationLevel
        _dateResigned = dateResigned

    End Sub

    ''' <summary>
    ''' Leaves every field Nothing, for callers that fill the record through its properties.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property TypeOfMember As String
        Get
            Return _typeOfmember
        End Get
        Set(ByVal value As String)
            _typeOfmember = value
        End Set
    End Property

    Public Property DateElected As String
        Get
            Return _dateElected
        End Get
        Set(ByVal value As String)
            _dateElected = value
        End Set
    End Property

    Public Property Capacity As String
        Get
            Return _capacity
        End Get
        Set(ByVal value As String)
            _capacity = value
        End Set
    End Property

    Public Property MembershipStatus As String
        Get
            Return _membershipStatus
        End Get
        Set(ByVal value As String)
            _membershipStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Read and written through _governmentType, the first argument after govmembershipID in the
    ''' constructor.
    ''' </summary>
    Public Property GovType As String
        Get
            Return _governmentType
        End Get
        Set(ByVal value As String)
            _governmentType = value
        End Set
    End Property
End Class
