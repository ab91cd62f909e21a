''' <summary>
''' Holds one record for an individual: mortality type, category, pregnancy leave start and end,
''' incident and link ID, all strings. It is keyed by an individual ID rather than a learner ID.
''' Values come from the seven-argument constructor, whose parameters follow the field order, or
''' from properties after the empty constructor.
''' </summary>
Public Class Mortality
    Private _individualID As String
    Private _mortalityType As String
    Private _category As String
    ''' <summary>
    ''' The two leave dates are plain text and are not compared with each other, so either can be
    ''' set without the other.
    ''' </summary>
    Private _pregnancyLeaveFrom As String
    Private _pregnancyLeaveTo As String
    Private _incident As String
    ''' <summary>
    ''' The link ID is stored as given, and this class does not resolve or check what it refers to.
    ''' </summary>
    Private _linkID As String

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Parameters map one to one onto fields in declaration order, and every one is a String, so a
    ''' misplaced argument still compiles.
    ''' </summary>
    Public Sub New(individualID As String, mortalityType As String, category As String, pregnancyLeaveFrom As String, pregnancyLeaveTo As String, incident As String, linkID As String)
        _individualID = individualID
        _mortalityType = mortalityType
        _category = category
        _pregnancyLeaveFrom = pregnancyLeaveFrom
        _pregnancyLeaveTo = pregnancyLeaveTo
        _incident = incident
        _linkID = linkID
    End Sub
    Public Property LinkID() As String
        Get
            Return _linkID
        End Get
        Set(value As String)
            _linkID = value
        End Set
    End Property
    Public Property Incident() As String
        Get
            Return _incident
        End Get
        Set(value As String)
            _incident = value
        End Set
    End Property
    Public Property PregnancyLeaveTo() As String
        Get
            Return _pregnancyLeaveTo
        End Get
        Set(value As String)
            _pregnancyLeaveTo = value
        End Set
    End Property
    Public Property PregnancyLeaveFrom() As String
        Get
            Return _pregnancyLeaveFrom
        End Get
        Set(value As String)
            _pregnancyLeaveFrom = value
        End Set
    End Property
    Public Property Category() As String
        Get
            Return _category
        End Get
        Set(value As String)
            _category = value
        End Set
    End Property
    Public Property MortalityType() As String
        Get
            Return _mortalityType
        End Get
        Set(value As String)
            _mortalityType = value
        End Set
    End Property
    ''' <summary>
    ''' Identifies the individual, independent of any learner ID used by the other record classes.
    ''' </summary>
    Public Property IndividualID() As String
        Get
            Return _individualID
        End Get
        Set(value As String)
            _individualID = value
        End Set
    End Property

End Class
