Imports System.IO
Imports SASAMSInterfaceVELSANIAPrj
Imports Xunit

Public Class XMLDocumentTests

    <Fact>
    Public Sub DocumentIsSavedAndReadBackWithItsEncryptedElementInPlainText()
        ' A GUID name keeps this file apart from other runs.
        Dim filePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        ' A unique container name means no key is shared with other tests or runs.
        Dim keyContainer As String = "test" & Guid.NewGuid().ToString("N")
        Dim writer As New SASamsInterfaceXMLProcessor()
        writer.createDocument()
        Dim root = writer.addChildOfRoot("Root")
        Dim header = writer.addChildOfChild(root, "Header")
        writer.addChildOfChild(header, "EmisNumber", Nothing, Nothing, "500123456")
        ' The Learner element gets an Id attribute of "7" but no value.
        writer.addChildOfChild(header, "Learner", "Id", "7")
        ' Zero and False are values, not missing ones.
        writer.addChildOfChild(header, "SequenceNumber", "type", 0, 0)
        writer.addChildOfChild(header, "Boarder", Nothing, Nothing, False)
        writer.addChildOfChild(writer.addChildOfChild(root, "Personnel"), "IDNumber", Nothing, Nothing, "8001015009087")
        ' Only Personnel is encrypted. The reader with the same container gets IDNumber back in
        ' plain text, next to the header values.
        writer.encryptXML("Personnel", keyContainer)
        writer.saveDocument(filePath)
        Try
            Dim reader As New SASamsInterfaceXMLProcessor()
            reader.createDocument()
            reader.getDocument(filePath, keyContainer)
            Assert.Equal("500123456", reader.getAnyNodeValue("//EmisNumber"))
            Assert.Equal("8001015009087", reader.getAnyNodeValue("//IDNumber"))
            Assert.Equal("0", reader.getAnyNodeValue("//SequenceNumber"))
            ' getAnyNodeSet returns the matching nodes, and the type attribute written as 0 reads
            ' back as "0".
            Assert.Equal("0", reader.getAnyNodeSet("//SequenceNumber")(0).Attributes("type").Value)
            ' False is stored as its text "False".
            Assert.Equal("False", reader.getAnyNodeValue("//Boarder"))
        Finally
            ' The key container and the file are removed even when an assertion fails.
            writer.deleteKey(keyContainer)
            File.Delete(filePath)
        End Try
    End Sub

End Class
