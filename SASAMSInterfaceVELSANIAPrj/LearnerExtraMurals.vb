''' <summary>
''' Records one extramural activity for a learner in a given term and year, as four strings set by
''' the four-argument constructor or by properties after the empty one. TermNo and DataYear are
''' text, so "1" and "01" count as different terms, and year comparisons are character comparisons.
''' </summary>
Public Class LearnerExtraMurals
    Private _extraMuralName As String
    Private _learnerID As String
    Private _termNo As String
    Private _dataYear As String

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The activity name comes first and the learner ID second, so positional calls must keep that
    ''' order; swapping them still compiles because both are strings.
    ''' </summary>
    Public Sub New(extraMuralName As String, learnerID As String, termNo As String, dataYear As String)
        _extraMuralName = extraMuralName
        _learnerID = learnerID
        _termNo = termNo
        _dataYear = dataYear
    End Sub
    Public Property ExtraMuralName() As String
        Get
            Return _extraMuralName
        End Get
        Set(value As String)
            _extraMuralName = value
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
    Public Property TermNo() As String
        Get
            Return _termNo
        End Get
        Set(value As String)
            _termNo = value
        End Set
    End Property
    Public Property DataYear() As String
        Get
            Return _dataYear
        End Get
        Set(value As String)
            _dataYear = value
        End Set
    End Property
End Class
