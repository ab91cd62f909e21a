Public Class ParentDetails
    Public Sub New()
    End Sub
    Public Sub New(ParamArray v() As String)
    End Sub
    Public Property EmailAddress As String
    Public Property FirstTelephoneCode As String
    Public Property FirstTelephoneNumber As String
    Public Property Gender As String
    Public Property HomeLanguage As String
    Public Property IncidentType As String
    Public Property Initials As String
    Public Property LearnerID As String
    Public Property MaratalStatus As String
    Public Property ParentID As String
    Public Property ParentIDNumber As String
    Public Property ParentName As String
    Public Property ParentSurname As String
    Public Property PostalAddressOne As String
    Public Property PostalAddressThree As String
    Public Property PostalAddressTwo As String
    Public Property PostalCode As String
    Public Property Race As String
    Public Property RelationShip As String
    Public Property SecondTelephoneCode As String
    Public Property SecondTelephoneNumber As String
    Public Property StreeAddressLineThree As String
    Public Property StreeCode As String
    Public Property StreetAddressLineOne As String
    Public Property StreetAddressLineTwo As String
    Public Property ThirdTelephoneCode As String
    Public Property ThirdTelephoneNumber As String
    Public Property Title As String
End Class
