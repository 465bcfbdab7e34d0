Imports Xunit

Public Class QuickValidationTests
    Private Function NewScheme(active As Boolean, validUntil As Date, salt As String) As String
        Dim schemeGUID = Guid.NewGuid.ToString
        Db("INSERT INTO ProfileSchemes (GUID, Description, active, validUntil) VALUES (@p0, @p1, @p2, @p3)", schemeGUID, "Scheme " & schemeGUID, active, validUntil)
        ' A Nothing salt leaves the scheme with no salt param row, which is the case the 1095
        ' check relies on.
        If salt IsNot Nothing Then Db("INSERT INTO ProfileParams VALUES (@p0, '\\WebApp\\ParamSalt', @p1)", schemeGUID, salt)
        Return schemeGUID
    End Function

    ' The str a phone sends: AES-256-CBC keyed from the session ID and the scheme's salt.
    Private Function PhoneString(sessionid As String, salt As String, params As String) As String
        ' The first 16 characters of the session ID's hash give the 16 ASCII bytes that CBC needs
        ' as its IV. That same prefix, joined with the salt, is hashed again to form the key.
        Dim iv = HelpersObnorelPublic.Crypt.MD5.MD5Hash(sessionid, 0).Substring(0, 16)
        Dim aes = Security.Cryptography.Aes.Create()
        aes.Key = Text.Encoding.ASCII.GetBytes(HelpersObnorelPublic.Crypt.MD5.MD5Hash(iv & salt, 0))
        aes.IV = Text.Encoding.ASCII.GetBytes(iv)
        Dim bytes = Text.Encoding.ASCII.GetBytes(params)
        ' Base64 output can contain +, / and =, so it is escaped before it goes into the query
        ' string.
        Return Uri.EscapeDataString(Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length)))
    End Function

    Private Function ExceptionCode(query As String) As String
        ' Reads the code of the first Exception element. An answer without one throws, which fails
        ' the test.
        Return Xml.Linq.XDocument.Parse(GetPage("quickvalidation.aspx?" & query)).Root.Element("Exceptions").Element("Exception").Attribute("code").Value
    End Function

    <Fact>
    Public Sub NoQueryStringAnswersException1001()
        Dim answer = Xml.Linq.XDocument.Parse(GetPage("quickvalidation.aspx"))
        Assert.Equal("Cloud_Provisioning", answer.Root.Name.LocalName)
        Assert.Equal("1001", answer.Root.Element("Exceptions").Element("Exception").Attribute("code").Value)
    End Sub

    <Fact>
    Public Sub AnswersEachPhonesDecryptedParams()
        ' Repeating the two phones 20 times makes 40 requests, run four at a time, so any state
        ' the page shares between requests would mix up the answers.
        Dim scheme = NewScheme(True, #12/30/1899#, "pepper")
        ' Phones asking at once each get their own params.
        Enumerable.Repeat({New String() {"s1", "PHONE-1", "LIC-1", "PREV-1", "4711", "3", "120", "1", "True"},
                           New String() {"s2", "PHONE-2", "LIC-2", "", "4812", "7", "0", "no", "False"}}, 20).SelectMany(Function(pair) pair).AsParallel.WithDegreeOfParallelism(4).ForAll(Sub(phone)
            ' tagstr carries the scheme GUID. isdemo is sent as "1" or "no", and the answer must
            ' report it as the True or False held in phone(8).
            Dim str = PhoneString(phone(0), "pepper", String.Format("aid={1};licid={2};prevlicid={3};customernumber={4};tagstr={0};brandid={5};buildnumber={6};isdemo={7}", scheme, phone(1), phone(2), phone(3), phone(4), phone(5), phone(6), phone(7)))
            Dim answer = Xml.Linq.XDocument.Parse(GetPage($"quickvalidation.aspx?sch={scheme}&sessionid={phone(0)}&str={str}"))
            Dim values = answer.Root.Element("Params").Elements("Param").ToDictionary(Function(p) p.Attribute("name").Value, Function(p) p.Attribute("value").Value)
            ' Expected values line up by position with the names below. The second phone's empty
            ' prevlicid must come back as an empty PreviousLicID, and SkipLicenseDateCheck is
            ' always False.
            Assert.Equal({scheme, "Scheme " & scheme, phone(1), phone(4), phone(2), phone(3), phone(5), phone(6), phone(8), "False"},
                         {"SchemeGUID", "Scheme.Description", "LicenseKey", "CustomerNumber", "LICID", "PreviousLicID", "BrandID", "BuildNumber", "IsDemo", "SkipLicenseDateCheck"}.Select(Function(name) values(name)))
        End Sub)
    End Sub

    <Fact>
    Public Sub SchemeErrorsAnswerTheirCodes()
        ' A missing sch gives 3463. An unknown, inactive or two-days-expired scheme gives 1091,
        ' and an in-date scheme without a salt gives 1095.
        Assert.Equal("3463", ExceptionCode("sessionid=s1"))
        Assert.Equal("1091", ExceptionCode("sessionid=s1&sch=" & Guid.NewGuid.ToString))
        Assert.Equal("1091", ExceptionCode("sessionid=s1&sch=" & NewScheme(False, #12/30/1899#, "pepper")))
        Assert.Equal("1091", ExceptionCode("sessionid=s1&sch=" & NewScheme(True, Today.AddDays(-2), "pepper")))
        Assert.Equal("1095", ExceptionCode("sessionid=s1&sch=" & NewScheme(True, Today.AddDays(5), Nothing)))
    End Sub

    <Fact>
    Public Sub PhoneStringErrorsAnswerTheirCodesOrTheErrorText()
        Dim scheme = NewScheme(True, #12/30/1899#, "pepper")
        Dim query = $"sch={scheme}&sessionid=s1&str="
        ' Here tagstr names a different scheme (3581), and next aid is missing (3483).
        Assert.Equal("3581", ExceptionCode(query & PhoneString("s1", "pepper", "aid=A;licid=L;tagstr=other")))
        Assert.Equal("3483", ExceptionCode(query & PhoneString("s1", "pepper", "licid=L;tagstr=" & scheme)))
        ' Without licid the decrypted text is read once more as base64 of UTF-7.
        Assert.Equal("3481", ExceptionCode(query & PhoneString("s1", "pepper", Convert.ToBase64String(Text.Encoding.UTF7.GetBytes("aid=A;tagstr=" & scheme)))))
        ' Text that is not base64, and a request without sessionid, both get an answer other than
        ' the provisioning XML.
        Assert.DoesNotContain("Cloud_Provisioning", GetPage("quickvalidation.aspx?" & query & "notbase64"))
        Assert.DoesNotContain("Cloud_Provisioning", GetPage($"quickvalidation.aspx?sch={scheme}&str=" & PhoneString("s1", "pepper", "aid=A;licid=L;tagstr=" & scheme)))
    End Sub
End Class
