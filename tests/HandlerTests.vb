Public Class HandlerTests
    Const StorePath As String = "../../../../src/App_Data/licenses.json"

    Function Post(ByVal licensekey As String, ByVal LicenseCode As String) As XmlNode
        Dim shipped As String = IO.File.ReadAllText(StorePath)
        ' Store.Load rereads this file on every call, so the new entry takes effect without
        ' restarting the server, and the scheme key s1 matches the query's schemeguid.
        IO.File.WriteAllText(StorePath, "{""LicenseCodes"": [" & LicenseCode & "], ""SDKFunctionality"": {""s1"": ""f1""}}")
        Try
            Dim xDoc As New XmlDocument
            xDoc.LoadXml(New Net.WebClient().UploadString("http://127.0.0.1:8080/handler_mia_autoprov.ashx?schemeguid=s1&phoneid=p1&prevphoneid=&brandid=2&licensekey=" & licensekey & "&xxx_partnerID=7&lang=de", "%7B%7D"))
            Return xDoc.DocumentElement
        Finally
            IO.File.WriteAllText(StorePath, shipped)
        End Try
    End Function

    <Fact>
    Sub ActivePhoneGetsItsLicence()
        Dim response As XmlNode = Post("K1", "{""GUID"": ""g1"", ""CustomerNumber"": ""C9"", ""LicenseKey"": ""K1"", ""IsActive"": true, ""LicenseCounter"": 3, ""LicenseCodePhoneIds"": [{""PhoneId"": ""p1"", ""PhoneStatus"": 1}]}")
        Dim License As XmlNode = response("License")
        ' Traced: C9 and K1 come from the entry, LicenseCounter 3 appears as both counts, 1 marks
        ' the active key and the active phone p1, f1 is looked up by schemeguid s1, and 7 and de
        ' come from the query.
        Assert.Equal("C9 K1 3 3 1 1 f1 7 de", String.Join(" ", License("CustomerNumber").InnerText, License("LicenseKey").InnerText, License("CachedValueAvailableNumOfLicenses").InnerText, License("CachedValueTotalNumOfLicensesAllowed").InnerText, License("IsLicenseKeyActive").InnerText, License("HasThisInstallationBeenActivated").InnerText, License("SDKLicensedFunctionality").InnerText, License("PartnerID").InnerText, License("LanguageID").InnerText))
        Assert.Equal(3, response.SelectNodes("Licensing/WebLicURLs/URL").Count)
        Assert.Equal(2, response.SelectNodes("Licensing/LicURLs/URL").Count)
    End Sub

    <Fact>
    Sub InactivePhoneMissingKeyAndTestKey()
        Dim License As XmlNode = Post("K2", "{""GUID"": ""g2"", ""LicenseKey"": ""K2"", ""IsTestKey"": true, ""LicenseCodePhoneIds"": [{""PhoneId"": ""p1"", ""PhoneStatus"": 0}]}")("License")
        Assert.Equal("0", License("HasThisInstallationBeenActivated").InnerText)
        Assert.Equal("1", License("IsCurrentlyInTrialMode").InnerText)

        ' K3 matches no entry, so the stub lookup returns an empty LicenseCode, and the test
        ' expects no LicenseKey element and an inactive key.
        License = Post("K3", "{""GUID"": ""g2"", ""LicenseKey"": ""K2""}")("License")
        Assert.Null(License("LicenseKey"))
        Assert.Equal("0", License("IsLicenseKeyActive").InnerText)
    End Sub
End Class
