''' <summary>
''' Holds one flat row that combines a learner's personal and registration details with a single
''' subject and its mark, all as strings. Only a parameterless constructor exists, so each of the
''' thirty fields starts as Nothing and is filled by setting properties one at a time. Each property
''' reads or writes one field with no conversion or checks. Because there is only one subject field
''' and one mark field, a learner with several subjects needs one instance per subject, and the
''' personal fields are repeated in each.
''' </summary>
Public Class LearnerAnaMarks
    ''' <summary>
    ''' _learnerNumber, _accessionNo and _learnerId are three independent identifiers with their own
    ''' properties, and setting one does not update the others.
    ''' </summary>
    Private _learnerNumber As String
    Private _learnerSurname As String
    ''' <summary>
    ''' The three name fields are independent, and any name not set stays Nothing, so code that
    ''' joins them into a full name must handle Nothing for each.
    ''' </summary>
    Private _learnerName1 As String
    Private _learnerName2 As String
    Private _learnerName3 As String
    ''' <summary>
    ''' The immigrant ID and the national ID number sit side by side, and nothing here requires one
    ''' to be filled or stops both from being filled.
    ''' </summary>
    Private _immigrantID As String
    Private _nationalIDNo As String
    ''' <summary>
    ''' BirthDate and DateRegistered are text with no imposed format, so ordering them compares
    ''' characters, not dates.
    ''' </summary>
    Private _birthDate As String
    ''' <summary>
    ''' The fields ending in ID through _sNEStatusID hold codes as text, not numbers: "07" and "7"
    ''' are different values here, so any lookup against these codes must use the same formatting.
    ''' </summary>
    Private _populationGroupID As String
    Private _genderID As String
    Private _atSchoolLastYearID As String
    Private _otherCountryID As String
    Private _firstProvinceID As String
    Private _prePrimaryProgrammeID As String
    Private _boarderID As String
    Private _socialGrantRegisterID As String
    Private _barriersToLearningID As String
    Private _homeLanguageID As String
    ''' <summary>
    ''' The free-text _otherHomeLanguage pairs only by name with _homeLanguageID, and
    ''' _otherTeachingLanguage with _languageTeachingLearningID. Setting the free text does not
    ''' change the code, nor the reverse.
    ''' </summary>
    Private _otherHomeLanguage As String
    Private _languageTeachingLearningID As String
    Private _otherTeachingLanguage As String
    Private _dateRegistered As String
    Private _sNEStatusID As String
    ''' <summary>
    ''' Only one subject and one mark fit in a row, so the subject and mark always describe one
    ''' pairing.
    ''' </summary>
    Private _subject As String
    ''' <summary>
    ''' The mark is a string, so "75" and "75.0" stay distinct, and summing or averaging marks needs
    ''' conversion first.
    ''' </summary>
    Private _anaMark As String
    ''' <summary>
    ''' _gradeID, _className and _classID are set separately, and nothing keeps the class name
    ''' consistent with the class ID or the grade.
    ''' </summary>
    Private _gradeID As String
    Private _className As String
    Private _classID As String
    Private _accessionNo As String
    Private _learnerId As String

    ''' <summary>
    ''' The only constructor, so an instance is complete only after its properties have been
    ''' assigned.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Property LearnerNumber() As String
        Get
            Return _learnerNumber
        End Get
        Set(value As String)
            _learnerNumber = value
        End Set
    End Property
    Public Property LearnerSurname() As String
        Get
            Return _learnerSurname
        End Get
        Set(value As String)
            _learnerSurname = value
        End Set
    End Property
    Public Property LearnerName1() As String
        Get
            Return _learnerName1
        End Get
        Set(value As String)
            _learnerName1 = value
        End Set
    End Property
    Public Property LearnerName2() As String
        Get
            Return _learnerName2
        End Get
        Set(value As String)
            _learnerName2 = value
        End Set
    End Property
    Public Property LearnerName3() As String
        Get
            Return _learnerName3
        End Get
        Set(value As String)
            _learnerName3 = value
        End Set
    End Property
    Public Property ImmigrantID() As String
        Get
            Return _immigrantID
        End Get
        Set(value As String)
            _immigrantID = value
        End Set
    End Property
    Public Property NationalIDNo() As String
        Get
            Return _nationalIDNo
        End Get
        Set(value As String)
            _nationalIDNo = value
        End Set
    End Property
    Public Property BirthDate() As String
        Get
            Return _birthDate
        End Get
        Set(value As String)
            _birthDate = value
        End Set
    End Property
    Public Property PopulationGroupID() As String
        Get
            Return _populationGroupID
        End Get
        Set(value As String)
            _populationGroupID = value
        End Set
    End Property
    Public Property GenderID() As String
        Get
            Return _genderID
        End Get
        Set(value As String)
            _genderID = value
        End Set
    End Property
    Public Property AtSchoolLastYearID() As String
        Get
            Return _atSchoolLastYearID
        End Get
        Set(value As String)
            _atSchoolLastYearID = value
        End Set
    End Property
    Public Property OtherCountryID() As String
        Get
            Return _otherCountryID
        End Get
        Set(value As String)
            _otherCountryID = value
        End Set
    End Property
    Public Property FirstProvinceID() As String
        Get
            Return _firstProvinceID
        End Get
        Set(value As String)
            _firstProvinceID = value
        End Set
    End Property
    Public Property PrePrimaryProgrammeID() As String
        Get
            Return _prePrimaryProgrammeID
        End Get
        Set(value As String)
            _prePrimaryProgrammeID = value
        End Set
    End Property
    Public Property BoarderID() As String
        Get
            Return _boarderID
        End Get
        Set(value As String)
            _boarderID = value
        End Set
    End Property
    Public Property SocialGrantRegisterID() As String
        Get
            Return _socialGrantRegisterID
        End Get
        Set(value As String)
            _socialGrantRegisterID = value
        End Set
    End Property
    Public Property BarriersToLearningID() As String
        Get
            Return _barriersToLearningID
        End Get
        Set(value As String)
            _barriersToLearningID = value
        End Set
    End Property
    Public Property HomeLanguageID() As String
        Get
            Return _homeLanguageID
        End Get
        Set(value As String)
            _homeLanguageID = value
        End Set
    End Property
    Public Property OtherHomeLanguage() As String
        Get
            Return _otherHomeLanguage
        End Get
        Set(value As String)
            _otherHomeLanguage = value
        End Set
    End Property
    Public Property LanguageTeachingLearningID() As String
        Get
            Return _languageTeachingLearningID
        End Get
        Set(value As String)
            _languageTeachingLearningID = value
        End Set
    End Property
    Public Property OtherTeachingLanguage() As String
        Get
            Return _otherTeachingLanguage
        End Get
        Set(value As String)
            _otherTeachingLanguage = value
        End Set
    End Property
    Public Property DateRegistered() As String
        Get
            Return _dateRegistered
        End Get
        Set(value As String)
            _dateRegistered = value
        End Set
    End Property
    Public Property SNEStatusID() As String
        Get
            Return _sNEStatusID
        End Get
        Set(value As String)
            _sNEStatusID = value
        End Set
    End Property
    ''' <summary>
    ''' The brackets only escape the identifier and do not change behaviour: callers use it as
    ''' Subject, and it reads and writes _subject like any other property.
    ''' </summary>
    Public Property [Subject]() As String
        Get
            Return _subject
        End Get
        Set(value As String)
            _subject = value
        End Set
    End Property
    Public Property AnaMark() As String
        Get
            Return _anaMark
        End Get
        Set(value As String)
            _anaMark = value
        End Set
    End Property
    Public Property GradeID() As String
        Get
            Return _gradeID
        End Get
        Set(value As String)
            _gradeID = value
        End Set
    End Property
    Public Property ClassName() As String
        Get
            Return _className
        End Get
        Set(value As String)
            _className = value
        End Set
    End Property
    Public Property ClassID() As String
        Get
            Return _classID
        End Get
        Set(value As String)
            _classID = value
        End Set
    End Property
    Public Property AccessionNo() As String
        Get
            Return _accessionNo
        End Get
        Set(value As String)
            _accessionNo = value
        End Set
    End Property
    ''' <summary>
    ''' Returns _learnerId, the last field declared, not _learnerNumber.
    ''' </summary>
    Public Property LearnerID() As String
        Get
            Return _learnerId
        End Get
        Set(value As String)
            _learnerId = value
        End Set
    End Property


End Class
