Namespace Global.SASAMSInterfaceHelpers
    Public Class TitleHelper
        Public Shared Function GetTitleID(v As String) As String
            Return v
        End Function
    End Class
    Public Class RaceHelper
        Public Shared Function GetRaceID(v As String) As String
            Return v
        End Function
    End Class
    Public Class LanguageHelper
        Public Shared Function GetLanguageID(v As String) As String
            Return v
        End Function
    End Class
    Public Class ParentLearnerRelationshipHelper
        Public Shared Function GetParentLearnerRelationship(v As String) As String
            Return v
        End Function
    End Class
    Public Class MaritalStatusHelper
        Public Shared Function GetMaritalStatusID(v As String) As String
            Return v
        End Function
    End Class
End Namespace
