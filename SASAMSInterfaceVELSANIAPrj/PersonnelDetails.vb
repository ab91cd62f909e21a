''' <summary>
''' An educator or staff member named on a serious incident, as complainant or perpetrator. All
''' values are text and are stored as given.
''' </summary>
Public Class PersonnelDetails

    Private _personnelID As String
    Private _personnelFirstName As String
    Private _surname As String
    Private _idNumber As String
    Private _personnelType As String
    Private _incidentType As String

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The persalNumber argument is accepted in its place in the argument list but not kept;
    ''' nothing reads it back. personnelType is "E" for an educator or "S" for staff, and
    ''' incidentType is "comp" or "perp".
    ''' </summary>
    Public Sub New(personnelID As String, firstName As String, surname As String, persalNumber As String, idNumber As String, personnelType As String, incidentType As String)
        _personnelID = personnelID
        _personnelFirstName = firstName
        _surname = surname
        _idNumber = idNumber
        _personnelType = personnelType
        _incidentType = incidentType
    End Sub

    ''' <summary>
    ''' The database id of the educator or staff member. Educator and staff ids come from
    ''' separate tables, so the same value can appear with both PersonnelType values.
    ''' </summary>
    Public Property PersonnelID As String
        Get
            Return _personnelID
        End Get
        Set(value As String)
            _personnelID = value
        End Set
    End Property

    Public Property PersonnelFirstName As String
        Get
            Return _personnelFirstName
        End Get
        Set(value As String)
            _personnelFirstName = value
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

    Public Property IDNumber As String
        Get
            Return _idNumber
        End Get
        Set(value As String)
            _idNumber = value
        End Set
    End Property

    Public Property PersonnelType As String
        Get
            Return _personnelType
        End Get
        Set(value As String)
            _personnelType = value
        End Set
    End Property

    Public Property IncidentType As String
        Get
            Return _incidentType
        End Get
        Set(value As String)
            _incidentType = value
        End Set
    End Property

End Class
