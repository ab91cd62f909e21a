Imports System.IO
Imports SASAMSInterfaceVELSANIAPrj
Imports Xunit

Public Class DatabaseTests

    Private Const SchoolSchema As String = "stubs/Jet/SchoolDatabase.sql"
    Private Const ControlSchema As String = "001_SASAMSInterfaceVELSANIAPrj/src/SASAMSInterfaceControl.sql"

    <Fact>
    Public Sub EmisNumberAndDistrictAreLookedUp()
        Dim folder As String = NewFolder()
        Dim school As String = Path.Combine(folder, "school.mdb")
        MakeDatabase(school, SchoolSchema, "insert into General_Info (EmisCode, District) values (' 500123456 ', 'Tshwane South');")
        Dim processor As New SASamsInterfaceProcessor()
        Assert.True(processor.retrieveEmisNumber(school, "Admin", ""))
        Assert.Equal("500123456", processor.getEmisNumber)
        processor.retrieveDistrictName(school, "Admin", "")
        Assert.Equal("Tshwane South", processor.getDistrictName)

        Dim empty As String = Path.Combine(folder, "empty.mdb")
        MakeDatabase(empty, SchoolSchema)
        Assert.False(New SASamsInterfaceProcessor().retrieveEmisNumber(empty, "Admin", ""))
    End Sub

    <Fact>
    Public Sub FirstRunAddsTheSchoolDatabasesRowAndTheSecondKeepsIt()
        Dim folder As String = NewFolder()
        Dim school As String = Path.Combine(folder, "school.mdb")
        Dim control As String = Path.Combine(folder, "SASAMSInterfaceControlSchool.mdb")
        MakeDatabase(school, SchoolSchema, "tests/SASAMSInterfaceTests/Data/SchoolData.sql")
        MakeDatabase(control, ControlSchema)

        Call New SASamsInterfaceProcessor().createInterfaceFiles(folder, school, "Admin", "", Path.Combine(folder, "interface"), "s")
        Dim firstRun As String = QueryDatabase(control, "select SchoolDatabaseEMISCode, SchoolDatabaseDeploymentCode, SchoolDatabaseDeploymentDate, SchoolDatabaseExtractionFlag, SchoolDatabaseExtractionDate is not null from SchoolDatabases")
        Assert.Equal("500123456|D1|2026-01-10 08:00:00|1|1", firstRun)

        Call New SASamsInterfaceProcessor().createInterfaceFiles(folder, school, "Admin", "", Path.Combine(folder, "interface"), "s")
        Assert.Equal("1", QueryDatabase(control, "select count(*) from SchoolDatabases"))
        Assert.StartsWith("500123456|D1|2026-01-10 08:00:00", QueryDatabase(control, "select SchoolDatabaseEMISCode, SchoolDatabaseDeploymentCode, SchoolDatabaseDeploymentDate from SchoolDatabases"))
    End Sub

End Class
