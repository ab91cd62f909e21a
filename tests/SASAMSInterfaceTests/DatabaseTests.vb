Imports System.IO
Imports SASAMSInterfaceVELSANIAPrj
Imports Xunit

Public Class DatabaseTests

    Private Const SchoolSchema As String = "stubs/Jet/SchoolDatabase.sql"

    <Fact>
    Public Sub EmisNumberAndDistrictAreLookedUp()
        Dim folder As String = NewFolder()
        Dim school As String = Path.Combine(folder, "school.mdb")
        ' The EmisCode goes in with a space on each side, and the assertion below expects it
        ' without them, so retrieveEmisNumber is expected to trim what it reads.
        MakeDatabase(school, SchoolSchema, "insert into General_Info (EmisCode, District) values (' 500123456 ', 'Tshwane South');")
        Dim processor As New SASamsInterfaceProcessor()
        Assert.True(processor.retrieveEmisNumber(school, "Admin", ""))
        Assert.Equal("500123456", processor.getEmisNumber)
        processor.retrieveDistrictName(school, "Admin", "")
        Assert.Equal("Tshwane South", processor.getDistrictName)

        Dim empty As String = Path.Combine(folder, "empty.mdb")
        ' Built from the schema with no insert of its own, this database gives retrieveEmisNumber
        ' no school row to read, and it then returns False.
        MakeDatabase(empty, SchoolSchema)
        Assert.False(New SASamsInterfaceProcessor().retrieveEmisNumber(empty, "Admin", ""))
    End Sub

End Class
