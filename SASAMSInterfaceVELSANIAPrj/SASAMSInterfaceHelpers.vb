Namespace Global.SASAMSInterfaceHelpers

    ''' <summary>
    ''' The Title column already holds what is exported as TitleID: the personnel import stores a
    ''' received TitleID in it unchanged, and the personnel exports for categories 13 and 14 write it
    ''' back unchanged. The value is therefore passed through as it is.
    ''' </summary>
    Public Class TitleHelper
        ''' <summary>
        ''' Nothing gives an empty string. Callers check the length of the result and cut a value
        ''' longer than 5 characters, so free text is left for them to report.
        ''' </summary>
        Public Shared Function GetTitleID(ByVal Value As String) As String
            If Value Is Nothing Then
                Return ""
            End If
            Return Value
        End Function
    End Class

    Public Class RaceHelper
        ''' <summary>
        ''' Maps the population group text to its export code. The comparison ignores case and needs
        ''' the exact text, including the slash. Nothing, empty and any unlisted value give "5", as
        ''' in the personnel exports.
        ''' </summary>
        Public Shared Function GetRaceID(ByVal Value As String) As String
            If Value Is Nothing Then
                Return "5"
            End If
            Select Case Value.ToLower
                Case "african/black"
                    Return "1"
                Case "coloured"
                    Return "2"
                Case "asian/indian"
                    Return "3"
                Case "white"
                    Return "4"
                Case Else
                    Return "5"
            End Select
        End Function
    End Class

    Public Class LanguageHelper
        ''' <summary>
        ''' Maps the language name to its export code, using the same table as the personnel
        ''' exports and imports. The comparison ignores case. Nothing, empty and any unlisted
        ''' value give "13", the code for "Other". Learner languages are stored as numbers and go
        ''' through GethomeLanguage instead.
        ''' </summary>
        Public Shared Function GetLanguageID(ByVal Value As String) As String
            If Value Is Nothing Then
                Return "13"
            End If
            Select Case Value.ToLower
                Case "afrikaans"
                    Return "1"
                Case "english"
                    Return "2"
                Case "isindebele"
                    Return "3"
                Case "sepedi"
                    Return "4"
                Case "siswati"
                    Return "5"
                Case "xitsonga"
                    Return "6"
                Case "tshivenda"
                    Return "7"
                Case "setswana"
                    Return "8"
                Case "isixhosa"
                    Return "9"
                Case "isizulu"
                    Return "10"
                Case "sesotho"
                    Return "11"
                Case "sign language"
                    Return "12"
                Case "other"
                    Return "13"
                Case Else
                    Return "13"
            End Select
        End Function
    End Class

    ''' <summary>
    ''' No table for the relationship codes is kept here, so the stored value is passed through as
    ''' it is.
    ''' </summary>
    Public Class ParentLearnerRelationshipHelper
        ''' <summary>
        ''' Nothing gives an empty string; any other value is returned unchanged.
        ''' </summary>
        Public Shared Function GetParentLearnerRelationship(ByVal Value As String) As String
            If Value Is Nothing Then
                Return ""
            End If
            Return Value
        End Function
    End Class

    ''' <summary>
    ''' No table for the marital status codes is kept here, so the stored value is passed through
    ''' as it is.
    ''' </summary>
    Public Class MaritalStatusHelper
        ''' <summary>
        ''' Nothing gives an empty string; any other value is returned unchanged.
        ''' </summary>
        Public Shared Function GetMaritalStatusID(ByVal Value As String) As String
            If Value Is Nothing Then
                Return ""
            End If
            Return Value
        End Function
    End Class

End Namespace
