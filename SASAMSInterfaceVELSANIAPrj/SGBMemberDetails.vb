''' <summary>
''' Holds the details of one SGB member as plain String values with no checks or conversion: names,
''' contact numbers, address, languages, and membership and term data. It can be built all at once
''' through the 27-argument constructor. It can also be built empty through the parameterless one
''' and then filled property by property. Every property reads and writes its own backing field
''' directly, so what is set is exactly what is returned, including Nothing or empty text.
''' </summary>
Public Class SGBMemberDetails
    ''' <summary>
    ''' All fields are String, dates included, so the election, term-end and resignation dates stay
    ''' in whatever text form the caller supplies and are never parsed or compared here.
    ''' </summary>
    Private _firstName, _initials, _title, _race, _gender, _homeLanguage, _secondlanguage, _telephoneCode As String
    Private _telephoneNumber, _cellPhone, _faxCode, _faxNumber, _emailAddress, _addressLineOne As String
    ''' <summary>
    ''' _governmentType and _educationLevel are exposed under the shorter property names GovType and
    ''' EdLevel, while the other fields match their property's name apart from case.
    ''' </summary>
    Private _addressLineTwo, _addressLineThree, _addressCode, _governmentType, _membershipStatus, _capacity As String
    Private _dateElected, _typeOfmember, _linkID, _surname, _termEnds, _educationLevel As String
    Private _dateResigned As String

    ''' <summary>
    ''' Like every property here, the setter stores the value unchanged, so a caller that needs a
    ''' date must parse this text itself.
    ''' </summary>
    Public Property DateResigned() As String
        Get
            Return _dateResigned
        End Get
        Set(ByVal value As String)
            _dateResigned = value
        End Set
    End Property

    ''' <summary>
    ''' EdLevel reads and writes _educationLevel, so code looking for an EducationLevel property
    ''' will not find one.
    ''' </summary>
    Public Property EdLevel() As String
        Get
            Return _educationLevel
        End Get
        Set(ByVal value As String)
            _educationLevel = value
        End Set
    End Property

    Public Property TermEnds() As String
        Get
            Return _termEnds
        End Get
        Set(ByVal value As String)
            _termEnds = value
        End Set
    End Property

    Public Property Surname() As String
        Get
            Return _surname
        End Get
        Set(ByVal value As String)
            _surname = value
        End Set
    End Property


    ''' <summary>
    ''' Arguments are positional and all String, so swapping two of them still compiles and stores
    ''' each value in the wrong field. The order is firstName, initials, title, race, gender, the
    ''' two languages, phone, cell, fax and email, three address lines and code, then
    ''' governmentType, membershipStatus, capacity, dateElected, typeOfmember, linkID, surname,
    ''' termEnds, educationLevel and dateResigned.
    ''' </summary>
    Public Sub New(ByVal firstName As String, ByVal initials As String, ByVal title As String, ByVal race As String, _
                   ByVal gender As String, ByVal homeLanguage As String, ByVal secondlanguage As String, ByVal telephoneCode As String, ByVal telephoneNumber As String, _
                   ByVal cellPhone As String, ByVal faxCode As String, ByVal faxNumber As String, ByVal emailAddress As String, ByVal addressLineOne As String, _
                   ByVal addressLineTwo As String, ByVal addressLineThree As String, ByVal addressCode As String, ByVal governmentType As String, ByVal membershipStatus As String, _
                   ByVal capacity As String, ByVal dateElected As String, ByVal typeOfmember As String, ByVal linkID As String, ByVal surname As String, _
                   ByVal termEnds As String, ByVal educationLevel As String, ByVal dateResigned As String)
        ' Each argument is copied to its field in the same order as the parameter list, and none
        ' is trimmed, checked or defaulted.
        _firstName = firstName
        _initials = initials
        _title = title
        _race = race
        _gender = gender
        _homeLanguage = homeLanguage
        _secondlanguage = secondlanguage
        _telephoneCode = telephoneCode
        _telephoneNumber = telephoneNumber
        _cellPhone = cellPhone
        _faxCode = faxCode
        _faxNumber = faxNumber
        _emailAddress = emailAddress
        _addressLineOne = addressLineOne
        _addressLineTwo = addressLineTwo
        _addressLineThree = addressLineThree
        _addressCode = addressCode
        _governmentType = governmentType
        _membershipStatus = membershipStatus
        _capacity = capacity
        _dateElected = dateElected
        _typeOfmember = typeOfmember
        _linkID = linkID
        ' Surname is passed near the end of the list, after linkID, not beside firstName.
        _surname = surname
        _termEnds = termEnds
        _educationLevel = educationLevel
        _dateResigned = dateResigned
    End Sub
    ''' <summary>
    ''' Leaves every field Nothing, so callers fill the object through the properties, for example
    ''' when values arrive one at a time.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' LinkID is stored as text like every other field, so an identifier with leading zeros keeps
    ''' them.
    ''' </summary>
    Public Property LinkID() As String
        Get
            Return _linkID
        End Get
        Set(ByVal value As String)
            _linkID = value
        End Set
    End Property

    Public Property TypeOfMember() As String
        Get
            Return _typeOfmember
        End Get
        Set(ByVal value As String)
            _typeOfmember = value
        End Set
    End Property

    Public Property DateElected() As String
        Get
            Return _dateElected
        End Get
        Set(ByVal value As String)
            _dateElected = value
        End Set
    End Property

    Public Property Capacity() As String
        Get
            Return _capacity
        End Get
        Set(ByVal value As String)
            _capacity = value
        End Set
    End Property

    Public Property MembershipStatus() As String
        Get
            Return _membershipStatus
        End Get
        Set(ByVal value As String)
            _membershipStatus = value
        End Set
    End Property

    ''' <summary>
    ''' GovType is the public name for _governmentType, which the constructor fills from its
    ''' governmentType argument.
    ''' </summary>
    Public Property GovType() As String
        Get
            Return _governmentType
        End Get
        Set(ByVal value As String)
            _governmentType = value
        End Set
    End Property

    Public Property AddressCode() As String
        Get
            Return _addressCode
        End Get
        Set(ByVal value As String)
            _addressCode = value
        End Set
    End Property

    Public Property AddressLineThree() As String
        Get
            Return _addressLineThree
        End Get
        Set(ByVal value As String)
            _addressLineThree = value
        End Set
    End Property

    Public Property AddressLineTwo() As String
        Get
            Return _addressLineTwo
        End Get
        Set(ByVal value As String)
            _addressLineTwo = value
        End Set
    End Property

    Public Property AddressLineOne() As String
        Get
            Return _addressLineOne
        End Get
        Set(ByVal value As String)
            _addressLineOne = value
        End Set
    End Property

    Public Property EmailAddress() As String
        Get
            Return _emailAddress
        End Get
        Set(ByVal value As String)
            _emailAddress = value
        End Set
    End Property

    Public Property FaxNumber() As String
        Get
            Return _faxNumber
        End Get
        Set(ByVal value As String)
            _faxNumber = value
        End Set
    End Property

    Public Property FaxCode() As String
        Get
            Return _faxCode
        End Get
        Set(ByVal value As String)
            _faxCode = value
        End Set
    End Property

    Public Property CellPhone() As String
        Get
            Return _cellPhone
        End Get
        Set(ByVal value As String)
            _cellPhone = value
        End Set
    End Property

    Public Property TelephoneNumber() As String
        Get
            Return _telephoneNumber
        End Get
        Set(ByVal value As String)
            _telephoneNumber = value
        End Set
    End Property

    Public Property TelephoneCode() As String
        Get
            Return _telephoneCode
        End Get
        Set(ByVal value As String)
            _telephoneCode = value
        End Set
    End Property

    ''' <summary>
    ''' SecondLanguage reads _secondlanguage, whose name differs from the property only in case.
    ''' </summary>
    Public Property SecondLanguage() As String
        Get
            Return _secondlanguage
        End Get
        Set(ByVal value As String)
            _secondlanguage = value
        End Set
    End Property

    Public Property HomeLanguage() As String
        Get
            Return _homeLanguage
        End Get
        Set(ByVal value As String)
            _homeLanguage = value
        End Set
    End Property

    Public Property Gender() As String
        Get
            Return _gender
        End Get
        Set(ByVal value As String)
            _gender = value
        End Set
    End Property

    Public Property Race() As String
        Get
            Return _race
        End Get
        Set(ByVal value As String)
            _race = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    Public Property Initials() As String
        Get
            Return _initials
        End Get
        Set(ByVal value As String)
            _initials = value
        End Set
    End Property


    ''' <summary>
    ''' FirstName and Surname are separate fields, with Initials and Title beside them, and the
    ''' class never joins them into a full name.
    ''' </summary>
    Public Property FirstName() As String
        Get
            Return _firstName
        End Get
        Set(ByVal value As String)
            _firstName = value
        End Set
    End Property

End Class
