Imports System.Xml
Imports System.IO

Public Class SASamsInterfaceXMLProcessor

    Private xmlDocument As XmlDocument
    Private xmlChild As XmlElement
    Private xmlChildOfChild As XmlElement
    Private xmlProcessingInstruction As XmlProcessingInstruction


    Public Sub createDocument()
        xmlDocument = New XmlDocument()
        xmlProcessingInstruction = xmlDocument.CreateProcessingInstruction("xml", "version='1.0'")
        xmlDocument.AppendChild(xmlProcessingInstruction)
    End Sub
    ''' <summary>
    ''' Add a child of the root element
    ''' </summary>
    ''' <param name="childName">Name of the child (can be null)</param>
    ''' <param name="attributeName">Name of the attribute (can be null)</param>
    ''' <param name="attributeValue">Value for the attribute (can be null)</param>
    ''' <param name="nodeValue">Value for the node (can be null)</param>
    ''' <returns>Child element added to the parent </returns>
    Public Function addChildOfRoot(ByVal childName As String, Optional ByVal attributeName As String = Nothing, Optional ByVal attributeValue As Object = Nothing, Optional ByVal nodeValue As Object = Nothing) As XmlElement
        If (Not childName = Nothing) Then
            xmlChild = xmlDocument.CreateElement(childName)

            If (Not attributeName = Nothing) Then
                If (Not attributeValue Is Nothing) Then
                    xmlChild.SetAttribute(attributeName, attributeValue)
                Else
                    xmlChild.SetAttribute(attributeName, "")
                End If

            End If

            If (Not nodeValue Is Nothing) Then
                xmlChild.InnerText = nodeValue
            End If

            xmlDocument.AppendChild(xmlChild)

            Return xmlChild
        End If

        Return Nothing

    End Function

    Public Function addChildOfChild(ByVal parentElement As XmlElement, ByVal childName As String, Optional ByVal attributeName As String = Nothing, Optional ByVal attributeValue As Object = Nothing, Optional ByVal nodeValue As Object = Nothing) As XmlElement

        If (Not childName = Nothing) Then
            xmlChildOfChild = xmlDocument.CreateElement(childName)

            If (Not attributeName = Nothing) Then
                If (Not attributeValue Is Nothing) Then
                    xmlChildOfChild.SetAttribute(attributeName, attributeValue)
                Else
                    xmlChildOfChild.SetAttribute(attributeName, "")
                End If
            End If

            If (Not nodeValue Is Nothing) Then
                xmlChildOfChild.InnerText = nodeValue
            End If

            parentElement.AppendChild(xmlChildOfChild)

            Return xmlChildOfChild
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' When the document is serialized, the namespace of that 
    ''' document is added to every node, this method strips 
    ''' all namespaces from your document 
    ''' </summary>
    ''' <param name="oldXMLDocument">XMLDocument that your want to remove the namespace from</param>
    ''' <returns>XMLDocument</returns>
    Public Function stripDocumentNamespace(ByVal oldXMLDocument As XmlDocument)
        Dim newXMLDocumentWithoutNameSpace As XmlDocument = New XmlDocument()

        newXMLDocumentWithoutNameSpace.LoadXml(System.Text.RegularExpressions.Regex.Replace(oldXMLDocument.OuterXml, "(xmlns:?[^=]*=[""][^""]*[""])", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline))
        Return newXMLDocumentWithoutNameSpace
    End Function

    ''' <summary>
    ''' Gets the value of any node from the document
    ''' </summary>
    ''' <param name="anyNode">Node you looking for in the document</param>
    ''' <returns>String (Node value)</returns>
    Public Function getAnyNodeValue(ByVal anyNode As String) As String
        Try
            If (Not anyNode Is Nothing) Then
                Dim xmlElement As XmlElement = xmlDocument.SelectSingleNode(anyNode)
                Return xmlElement.InnerText
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the value of any node in a node set,node from a document
    ''' </summary>
    ''' <param name="anyNode">Node you looking for in a nood set</param>
    ''' <param name="anyNodeElement">XML node within which you looking for ananay node</param>
    ''' <returns>String (Node value)</returns>
    Public Function getAnyNodeValueInNodeSet(ByVal anyNode As String, ByVal anyNodeElement As XmlElement) As String
        Try
            If (Not anyNode Is Nothing) And (Not anyNodeElement Is Nothing) Then
                Dim xmlElement As XmlElement = anyNodeElement.SelectSingleNode(anyNode)
                Return xmlElement.InnerText
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Get a node set of any node 
    ''' </summary>
    ''' <param name="anyNode">Node you looking for to make the search in XML document</param>
    ''' <returns>XmlNodeList</returns>
    Public Function getAnyNodeSet(ByVal anyNode As String) As XmlNodeList
        If (Not anyNode Is Nothing) Then
            Return xmlDocument.SelectNodes(anyNode)
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Save the XMLDocument compressed to a file
    ''' </summary>
    ''' <param name="filePath">Path in which the file will be save including the filename and extension</param>
    Public Sub saveDocument(ByVal filePath As String)
        Dim xml As String = xmlDocument.OuterXml
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(xml)
        Dim ms As New MemoryStream()

        Dim gzip As New Compression.GZipStream(ms, IO.Compression.CompressionMode.Compress, True)
        gzip.Write(bytes, 0, bytes.Length)
        gzip.Dispose()
        Dim fs As New FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
        fs.Position = 0
        ms.Position = 0
        Dim compressed(ms.Length - 1) As Byte
        ms.Read(compressed, 0, compressed.Length)

        fs.Write(compressed, 0, compressed.Length)

        ms.Dispose()
        gzip.Close()
        fs.Close()


    End Sub

    Public Sub getDocument(ByVal filePath As String, ByVal keyContainerName As String)
        'Open the FileStream containing the XML file to decompresss
        Using fileToDecompressAsStream As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim buffer As Byte() = New Byte(fileToDecompressAsStream.Length - 1) {}

            fileToDecompressAsStream.Read(buffer, 0, buffer.Length)

            Using memory As IO.MemoryStream = New IO.MemoryStream(buffer)

                If memory.Length > 0 Then
                    Using decompressionStream As Compression.GZipStream = New Compression.GZipStream(memory, Compression.CompressionMode.Decompress)

                        'Stream to hold the uncompressed bytes as they are actually decompressed.
                        Using uncompressedStream As IO.MemoryStream = New IO.MemoryStream()
                            decompressionStream.CopyTo(uncompressedStream)

                            Dim length As Int32 = CInt(uncompressedStream.Length)

                            'Get the original xml
                            Dim xml As String = Text.Encoding.UTF8.GetString(uncompressedStream.GetBuffer(), 0, length)

                            xmlDocument.LoadXml(xml)
                            decryptXML(keyContainerName)

                            xmlDocument = stripDocumentNamespace(xmlDocument)

                        End Using
                    End Using
                End If

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' This method deletes the public/private key pair from the machine
    ''' </summary>
    ''' <param name="containerName">Container name</param>
    Public Sub deleteKey(ByVal containerName As String)
        Dim cspParams As New Security.Cryptography.CspParameters()
        cspParams.KeyContainerName = containerName
        Using rsaProvider As New System.Security.Cryptography.RSACryptoServiceProvider(cspParams)
            rsaProvider.PersistKeyInCsp = False
        End Using
    End Sub

    ''' <summary>
    ''' Method to update the keys in the key containers for both lurits and sasams
    ''' </summary>
    Public Sub updateKeys(ByVal luritsKey As String, ByVal sasamsKey As String)
        '1. persist the lurits parameters (public key).

        Dim cspParams As New Security.Cryptography.CspParameters()
        cspParams.ProviderType = 1
        cspParams.KeyContainerName = "lurits"
        Using rsaProvider As New System.Security.Cryptography.RSACryptoServiceProvider(cspParams)
            Using rsaKeyProvider As New System.Security.Cryptography.RSACryptoServiceProvider()
                rsaKeyProvider.FromXmlString(luritsKey)

                Dim rsaKeyInfo As New Security.Cryptography.RSAParameters()
                rsaKeyInfo = rsaKeyProvider.ExportParameters(False)
                rsaProvider.ImportParameters(rsaKeyInfo)

                rsaProvider.PersistKeyInCsp = True
            End Using
        End Using

        '2. persist the sasams parameters (key pair).

        Dim cspParams2 As New Security.Cryptography.CspParameters()
        cspParams2.ProviderType = 1
        cspParams2.KeyContainerName = "sasams"
        Using rsaProvider As New System.Security.Cryptography.RSACryptoServiceProvider(cspParams2)
            Dim rsaKeyProvider2 As New System.Security.Cryptography.RSACryptoServiceProvider()
            rsaKeyProvider2.FromXmlString(sasamsKey)

            Dim rsaKeyInfo2 As New Security.Cryptography.RSAParameters()
            rsaKeyInfo2 = rsaKeyProvider2.ExportParameters(True)
            rsaProvider.ImportParameters(rsaKeyInfo2)

            rsaProvider.PersistKeyInCsp = True
        End Using
    End Sub

    ''' <summary>
    ''' Encrypt an XML node from a document
    ''' </summary>
    ''' <param name="elementToEncrypt">XML node you want to encrypt within a document</param>
    ''' <param name="keyContainerName">Container name </param>
    Public Sub encryptXML(ByVal elementToEncrypt As String, ByVal keyContainerName As String)

        'Check the arguments.
        If (elementToEncrypt Is Nothing) Then
            Throw New ArgumentNullException("Missing XML element name for encryption")
        End If

        Dim elementToEncryptElement As XmlElement = xmlDocument.GetElementsByTagName(elementToEncrypt)(0)
        If (elementToEncryptElement Is Nothing) Then
            Throw New ArgumentNullException("XML element to be encrypted does not exist in the DOM object")
        End If

        'Create a new CspParameters object to specify a key container.
        Dim cspParams As New Security.Cryptography.CspParameters()
        cspParams.KeyContainerName = keyContainerName

        ' Create a new RSA key and save it in the container.  This key will encrypt
        ' a symmetric key, which is then be embedded in the XML document.
        Using rsaProvider As New System.Security.Cryptography.RSACryptoServiceProvider(cspParams)

            ' A lurits key stored by updateKeys is public only; a key pair in the container was
            ' generated here, so the built-in key is used in its place.
            If (keyContainerName = "lurits") And Not rsaProvider.PublicOnly Then
                rsaProvider.FromXmlString("<RSAKeyValue><Modulus>tMftkYkPiwmTQFHJfxHH9Ta065YYzoh2lQvsP8vlCXr6lXA7LQ9tjiRsE9dwfU+OzrkBvQZs3GUGC3EoVDIVQ/zsLvfvD3CudRJwXdJcpuvs/1osaZ6n0KJ8ioqqucrZmClJVL9/SfEEFCNoHsr2PVaVksMjXBVLO8D5ds7Cwj0=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>")
            End If

            ' Create a new TripleDES key.
            Dim symmetricKey As New System.Security.Cryptography.TripleDESCryptoServiceProvider

            Dim encryptedKey As New System.Security.Cryptography.Xml.EncryptedKey()

            encryptedKey.CipherData = New System.Security.Cryptography.Xml.CipherData(System.Security.Cryptography.Xml.EncryptedXml.EncryptKey(symmetricKey.Key, rsaProvider, False))
            encryptedKey.EncryptionMethod = New System.Security.Cryptography.Xml.EncryptionMethod("http://www.w3.org/2001/04/xmlenc#rsa-1_5")


            If (Not keyContainerName = "lurits") Then
                Dim privateKey As String = rsaProvider.ToXmlString(True) 'private key for SASAMS domain
            End If

            Dim keyName As New System.Security.Cryptography.Xml.KeyInfoName()
            keyName.Value = keyContainerName
            encryptedKey.KeyInfo.AddClause(keyName)

            Dim encryptedContent As New System.Security.Cryptography.Xml.EncryptedXml()

            Dim encryptedElementData As Byte() = encryptedContent.EncryptData(elementToEncryptElement, symmetricKey, False)

            ' Construct an EncryptedData object and populate it with the desired encryption information.
            Dim encryptedData As New System.Security.Cryptography.Xml.EncryptedData()
            encryptedData.Type = "http://www.w3.org/2001/04/xmlenc#Element"
            encryptedData.Id = keyContainerName 'name of the rsa Key (SASAMS domain) as we are using the element to store data
            encryptedData.EncryptionMethod = New System.Security.Cryptography.Xml.EncryptionMethod("http://www.w3.org/2001/04/xmlenc#tripledes-cbc")
            encryptedData.KeyInfo = New System.Security.Cryptography.Xml.KeyInfo()
            encryptedData.KeyInfo.AddClause(New System.Security.Cryptography.Xml.KeyInfoEncryptedKey(encryptedKey))
            encryptedData.CipherData.CipherValue = encryptedElementData


            System.Security.Cryptography.Xml.EncryptedXml.ReplaceElement(elementToEncryptElement, encryptedData, False)

        End Using
    End Sub

    ''' <summary>
    ''' Decrypt an XML node from a document
    ''' </summary>
    ''' <param name="keyContainerName">Container name (Provider) - this must match the container name used for encryption (lurits/sasams)</param>
    Public Sub decryptXML(ByVal keyContainerName As String)
        'Create a new CspParameters object to specify a key container.
        Dim cspParams As New Security.Cryptography.CspParameters()
        cspParams.KeyContainerName = keyContainerName

        ' Get the RSA key from the container.  This key will decrypt
        ' the symmetric key embedded in the XML document.
        Dim rsaKey As Object = New System.Security.Cryptography.RSACryptoServiceProvider(cspParams)
        Try
            Dim listOfEncryptedData As XmlNodeList = xmlDocument.GetElementsByTagName("EncryptedData")

            If (listOfEncryptedData.Count > 0) Then
                Dim encryptedContent As New System.Security.Cryptography.Xml.EncryptedXml(xmlDocument)
                encryptedContent.AddKeyNameMapping(keyContainerName, rsaKey)
                encryptedContent.DecryptDocument()
            End If
        Finally
            ' Clear the RSA key.
            If (Not (rsaKey) Is Nothing) Then CType(rsaKey, IDisposable).Dispose()
        End Try
    End Sub
End Class
