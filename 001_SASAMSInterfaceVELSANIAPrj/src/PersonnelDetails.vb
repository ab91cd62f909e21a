Public Class PersonnelDetails
    Public Sub New()
    End Sub
    Public Sub New(ParamArray v() As String)
    End Sub
    Public Property IDNumber As String
    Public Property IncidentType As String
    Public Property PersonnelFirstName As String
    Public Property PersonnelType As String
    Public Property Surname As String
    Public Property personnelID As String
End Class
