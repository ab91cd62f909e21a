''' <summary>
''' Holds one barrier-to-learning entry for a learner as six strings: learner ID, disability ID,
''' date added, comment, barrier code and action code. There is only a parameterless constructor, so
''' every field is Nothing until its property is set, and no property checks or converts its value.
''' </summary>
Public Class LearnerBarriersToLearning
    Private _LearnerID As String
    Private _DisabilityID As String
    ''' <summary>
    ''' The date added keeps whatever text format the caller supplies.
    ''' </summary>
    Private _DateBarrierAdded As String
    Private _LearnerBarrierComment As String
    ''' <summary>
    ''' The barrier code and action code are separate from _DisabilityID, and this class does not
    ''' tie them together or require any of them.
    ''' </summary>
    Private _LearnerBarrierCode As String
    Private _LearnerBarrierActionCode As String

    Public Sub New()

    End Sub
    Public Property LearnerID() As String
        Get
            Return _LearnerID
        End Get
        Set(value As String)
            _LearnerID = value
        End Set
    End Property
    Public Property DisabilityID() As String
        Get
            Return _DisabilityID
        End Get
        Set(value As String)
            _DisabilityID = value
        End Set
    End Property
    Public Property DateBarrierAdded() As String
        Get
            Return _DateBarrierAdded
        End Get
        Set(value As String)
            _DateBarrierAdded = value
        End Set
    End Property
    Public Property LearnerBarrierComment() As String
        Get
            Return _LearnerBarrierComment
        End Get
        Set(value As String)
            _LearnerBarrierComment = value
        End Set
    End Property
    Public Property LearnerBarrierCode() As String
        Get
            Return _LearnerBarrierCode
        End Get
        Set(value As String)
            _LearnerBarrierCode = value
        End Set
    End Property
    Public Property LearnerBarrierActionCode() As String
        Get
            Return _LearnerBarrierActionCode
        End Get
        Set(value As String)
            _LearnerBarrierActionCode = value
        End Set
    End Property

End Class
