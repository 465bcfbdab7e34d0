Imports Xunit
Imports AutoprovSharedLibs.Structures

Public Class AllShopLicensesTests
    ''' <summary>
    ''' Decrypts with the key derived from sessionid, the same key Ask encrypts with, so the answer
    ''' only reads back if the service used that session's key.
    ''' </summary>
    Private Function Export(sessionid As String, body As Byte()) As Response.AllShopLicenses
        Dim answer = Post("services/allshoplicenses.aspx?sessionid=" & sessionid, body)
        Return HelpersObnorelPublic.Data.DeserializeObject(Of Response.AllShopLicenses)(answer, True, AutoprovSharedLibs.Helpers.GenerateEncryptionKey(sessionid))
    End Function

    Private Function Ask(sessionid As String, limit As Integer, Optional saltKeyMatch As String = Nothing, Optional type As RequestType = RequestType.GetAllShopLicenses) As Byte()
        Dim key = AutoprovSharedLibs.Helpers.GenerateEncryptionKey(sessionid)
        ' SaltKeyMatch defaults to the encryption key itself, which the service is expected to
        ' accept; passing another value gives a mismatch.
        Dim request As New Request.AllShopLicenses With {.SaltKeyMatch = If(saltKeyMatch, key), .RequestType = type, .Limit = limit, .ImportAll = True}
        Return HelpersObnorelPublic.Data.SerializeObject(request, True, key)
    End Function

    <Fact>
    Public Sub ExportsTheNewestInvoicedLicensesWithTheirPhones()
        ' Removes rows left from earlier runs, so the export sees a known set of export- codes.
        Db("DELETE FROM LicenseCodesPhones WHERE LicenseKey LIKE 'export-%'; DELETE FROM ShopLicenses WHERE LicenseKey LIKE 'export-%'")
        For Each license In {"export-1:inv:2999-01-01", "export-2::2999-05-01", "export-3:inv:2999-03-01", "export-4:inv:2999-02-01"}
            Dim values = license.Split(":"c)
            ' GUID and LicenseKey both take the first value; "export-2::..." splits into an empty
            ' invoice.
            Db("INSERT INTO ShopLicenses (GUID, LicenseKey, ShopInvoiceGUID, LicenseDate) VALUES (@p0, @p0, @p1, @p2)", values(0), values(1), values(2))
        Next
        Db("INSERT INTO LicenseCodesPhones VALUES ('export-p1', 'export-3', 'phone-1'), ('export-p2', 'export-3', 'phone-2')")

        ' With limit 2 the expected answer is export-3 and then export-4: invoiced codes only,
        ' newest LicenseDate first. export-2 is left out for lacking an invoice despite the latest
        ' date, and export-1 for being the oldest.
        Dim answer = Export("session-1", Ask("session-1", 2))
        Assert.Null(answer.Exception)
        Assert.Equal({"export-3", "export-4"}, answer.LicenseCodes.Select(Function(code) code.LicenseKey))
        ' Phone IDs are sorted before comparing, so their order in the answer does not matter.
        Assert.Equal({"phone-1", "phone-2"}, answer.LicenseCodes(0).LicenseCodesPhoneIDs.Select(Function(phone) phone.PhoneId).OrderBy(Function(id) id))
        Assert.Empty(answer.LicenseCodes(1).LicenseCodesPhoneIDs)
    End Sub

    <Fact>
    Public Sub ErrorsAnswerTheirMessage()
        ' Each failure is expected back as an answer that carries the exception, not as an error
        ' response; 7 lies outside RequestType, which has one member.
        Assert.Equal("Empty Session ID", Export("", Ask("", 0)).Exception.Message)
        Assert.Equal("Empty request data bytes", Export("s", {}).Exception.Message)
        Assert.Equal("Could not deserialize request data", Export("s", {1, 2, 3}).Exception.Message)
        Assert.Equal("Salt key does not match", Export("s", Ask("s", 0, "other")).Exception.Message)
        Assert.Equal("Wrong request type", Export("s", Ask("s", 0, Nothing, 7)).Exception.Message)
    End Sub
End Class
