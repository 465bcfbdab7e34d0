Imports Xunit
Imports LicenseCode = AutoprovSharedLibs.Structures.LicenseCode
Imports AutoprovSharedLibs.Structures.Licensing

Public Class LicensingTests
    ''' <summary>
    ''' Ask encrypts every request with this key and decrypts the older answer types with it.
    ''' </summary>
    Private Const SharedKey = "YOUR_SHARED_SESSION_KEY"

    ' Sends a request as the shop does; answers the decoded answer, or Nothing when none comes. The v2018 answers are not encrypted.
    Private Function Ask(type As RequestType, customer As String, Optional request As Request = Nothing) As Object
        ' Type and customer are always overwritten, so callers set only the remaining fields.
        request = If(request, New Request)
        request.RequestType = type
        request.ShopCustomerGUID = customer
        Dim answer = Post("services/licensing.aspx", HelpersObnorelPublic.Data.SerializeObject(request, True, SharedKey))
        ' An empty answer is read as no answer, as expected for an empty customer or body.
        If answer.Length = 0 Then Return Nothing
        ' Only types that come before v2018_UpdateLicense in the enum get encrypted answers, so
        ' this test relies on the enum's order; the result is an Object that each test casts to
        ' what it expects.
        Return HelpersObnorelPublic.Data.DeserializeObject(Of Object)(answer, type < RequestType.v2018_UpdateLicense, SharedKey)
    End Function

    Private Function Create(customer As String, invoice As String, article As String, quantity As Integer, Optional active As Boolean = True, Optional licenseDate As Date = #2026-01-01#) As LicenseCode
        ' Fixed values for the fields that tests don't vary; CreateThenReadAndUpdateCodes checks
        ' that each one comes back.
        Return Ask(RequestType.CreateCustomerLicenseKey, customer, New Request With {.ShopInvoiceGUID = invoice, .ArticleGUID = article, .CustomerNumber = 4711, .InvoiceNumber = "R-1",
            .isActive = active, .BrandIndex = 2, .SchemeGUID = "S", .LicenseDate = licenseDate, .ValidUntil = #2027-01-01#, .Quantity = quantity, .Firstname = "Ada", .Lastname = "Lovelace", .Company = "Engines"})
    End Function

    Private Function L(Of T)(ParamArray items() As T) As List(Of T)
        Return items.ToList
    End Function

    Private Function PhoneOf(license As LicenseCode, phoneId As String) As String
        Dim phoneGUID = Guid.NewGuid.ToString
        ' The values are positional, so they follow the table's column order: row GUID, license
        ' key, phone ID.
        Db("INSERT INTO LicenseCodesPhones VALUES (@p0, @p1, @p2)", phoneGUID, license.LicenseKey, phoneId)
        Return phoneGUID
    End Function

    <Fact>
    Public Sub CreateThenReadAndUpdateCodes()
        ' A fresh customer GUID keeps each test's rows apart from other runs and from other tests.
        Dim customer = Guid.NewGuid.ToString
        Dim first = Create(customer, "inv-1", "art-1", 5)
        Create(customer, "inv-2", "art-2", 1, False)
        Assert.Equal({customer, "inv-1", "art-1", "R-1", "S", "Ada", "Lovelace", "Engines"}, {first.ShopCustomerGUID, first.ShopInvoiceGUID, first.ArticleGUID, first.InvoiceNumber, first.SchemeGUID, first.Firstname, first.Lastname, first.Company})
        ' The key length is 16, from the 16 hex digits that CreateCustomerLicenseKey takes.
        Assert.Equal({4711, 2, 5, 16}, {first.CustomerNumber, first.BrandIndex, first.Quantity, first.LicenseKey.Length})
        Assert.Equal({#2026-01-01#, #2027-01-01#}, {first.LicenseDate, first.ValidUntil})

        ' The second code is inactive, so only the first is listed here, while the _all query
        ' below returns both.
        Assert.Equal(first.GUID, Assert.Single(Ask(RequestType.GetCustomerLicenseKeys, customer)).GUID)
        Assert.Equal({"inv-1", "inv-2"}, CType(Ask(RequestType.GetCustomerLicenseKeys_all, customer), List(Of LicenseCode)).Select(Function(code) code.ShopInvoiceGUID).OrderBy(Function(g) g))

        ' Feb 1 is after the Jan 1 LicenseDate, so the code matches; with Dec 31, 2025 below it
        ' does not.
        Assert.Equal(first.GUID, Ask(RequestType.GetCustomerLicenseKey, customer, New Request With {.ShopInvoiceGUID = "inv-1", .ArticleGUID = "art-1", .LicenseDate = #2026-02-01#}).GUID)
        ' inv-0 matches nothing, but inv-2 is in invoiceGUIDs, so the second code is found through
        ' the list.
        Assert.Equal("inv-2", Ask(RequestType.GetCustomerLicenseKey, customer, New Request With {.ShopInvoiceGUID = "inv-0", .invoiceGUIDs = L("inv-9", "inv-2"), .ArticleGUID = "art-2", .LicenseDate = #2026-02-01#}).ShopInvoiceGUID)
        Assert.Null(Ask(RequestType.GetCustomerLicenseKey, customer, New Request With {.ShopInvoiceGUID = "inv-1", .ArticleGUID = "art-1", .LicenseDate = #2025-12-31#}))

        ' Matched by customer, invoice and article; all three changed fields are then read back.
        Ask(RequestType.UpdateCustomerLicenseCode, customer, New Request With {.ShopInvoiceGUID = "inv-1", .ArticleGUID = "art-1", .LicenseDate = #2026-03-01#, .ValidUntil = #2028-03-01#, .Quantity = 9})
        Dim updated As LicenseCode = Assert.Single(Ask(RequestType.GetCustomerLicenseKeys, customer))
        Assert.Equal({#2026-03-01#, #2028-03-01#}, {updated.LicenseDate, updated.ValidUntil})
        Assert.Equal(9, updated.Quantity)
    End Sub

    <Fact>
    Public Sub GetCustomerLicenseKey_v2FindsOrCreates()
        Dim customer = Guid.NewGuid.ToString
        Dim existing = Create(customer, "inv-1", "art-1", 1)
        ' inv-1 is among the invoices, so the existing code is returned and nothing is created.
        Assert.Equal(existing.GUID, Ask(RequestType.GetCustomerLicenseKey_v2, customer, New Request With {.invoiceGUIDs = L("inv-0", "inv-1"), .articleGUIDs = L("art-1")}).GUID)
        ' No code matches, so one is created from the first invoice, inv-2, and the first article,
        ' art-2, plus the request's other fields.
        Dim created As LicenseCode = Ask(RequestType.GetCustomerLicenseKey_v2, customer, New Request With {.invoiceGUIDs = L("inv-2", "inv-3"), .articleGUIDs = L("art-2"), .Quantity = 4, .Company = "New"})
        Assert.Equal({"inv-2", "art-2", "New", "4"}, {created.ShopInvoiceGUID, created.ArticleGUID, created.Company, created.Quantity.ToString})
        ' Exactly two rows: one from Create and one from the second v2 call.
        Assert.Equal(2, Db("SELECT * FROM ShopLicenses WHERE ShopCustomerGUID = @p0", customer).Rows.Count)
    End Sub

    <Fact>
    Public Sub PhonesAreListedAndUnregistered()
        Dim customer = Guid.NewGuid.ToString
        Dim license = Create(customer, "inv", "art", 1)
        Dim phoneA = PhoneOf(license, "phone-a")
        PhoneOf(license, "phone-b")
        Dim phones As List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID) = Ask(RequestType.GetCustomerLicenseKeysPhoneIDs, customer, New Request With {.LicenseKey = license.LicenseKey})
        Assert.Equal({"phone-a", "phone-b"}, phones.Select(Function(phone) phone.PhoneId).OrderBy(Function(id) id))
        ' The same key under another customer gives no phones, because the query also checks that
        ' the key belongs to that customer.
        Assert.Empty(Ask(RequestType.GetCustomerLicenseKeysPhoneIDs, "another customer", New Request With {.LicenseKey = license.LicenseKey}))

        Ask(RequestType.UnregisterPhone, customer, New Request With {.PhoneIdGUID = phoneA})
        ' After phone-a is unregistered, the license carries only phone-b.
        Assert.Equal("phone-b", Assert.Single(Assert.Single(Ask(RequestType.GetCustomerLicenseKeys, customer)).LicenseCodesPhoneIDs).PhoneId)
    End Sub

    <Fact>
    Public Sub ClearRedondantLicenseCodesKeepsTheEarliest()
        Dim customer = Guid.NewGuid.ToString
        ' kept and repeated share invoice and article and differ only by date; other has its own
        ' article, so it is never compared with them.
        Dim kept = Create(customer, "inv", "art", 1, True, #2026-01-01#)
        Dim repeated = Create(customer, "inv", "art", 1, True, #2026-02-01#)
        Dim other = Create(customer, "inv", "art-2", 1, True, #2026-02-01#)
        PhoneOf(repeated, "phone")
        Ask(RequestType.ClearRedondantLicenseCodes, customer)
        Assert.Equal({kept.GUID, other.GUID}.OrderBy(Function(g) g), CType(Ask(RequestType.GetCustomerLicenseKeys_all, customer), List(Of LicenseCode)).Select(Function(code) code.GUID).OrderBy(Function(g) g))
        ' The repeated code's phone was deleted along with it.
        Assert.Empty(Db("SELECT * FROM LicenseCodesPhones WHERE LicenseKey = @p0", repeated.LicenseKey).Rows)
    End Sub

    <Fact>
    Public Sub V2018UpdatesWriteTheirFields()
        Dim customer = Guid.NewGuid.ToString, intern = Guid.NewGuid.ToString
        Dim a = Create(customer, "inv", "art-a", 1), b = Create(customer, "inv", "art-b", 2)
        ' These changes exist only in memory until v2018_UpdateLicense writes them.
        a.InternCustomerGUID = intern
        b.InternCustomerGUID = intern
        b.Company = "Changed"
        Assert.Equal(2, CType(Ask(RequestType.v2018_UpdateLicense, customer, New Request With {.v2018data = L(a, b)}), List(Of LicenseCode)).Count)
        ' GetAllShopLicenses selects by InternCustomerGUID, so finding both codes shows that the
        ' intern GUID was written.
        Dim byIntern As List(Of LicenseCode) = Ask(RequestType.GetAllShopLicenses, customer, New Request With {.InternCustomerGUID = intern})
        Assert.Equal({"Changed", "Engines"}, byIntern.Select(Function(code) code.Company).OrderBy(Function(c) c))

        a.Quantity = 7
        ' Set but never written, because ModifyQuantity updates only Quantity; the answer still
        ' shows Engines.
        a.Company = "not written"
        Dim modified = Assert.Single(Ask(RequestType.v2018_ModifyQuantity, customer, New Request With {.v2018data = L(a)}))
        Assert.Equal({"7", "Engines"}, {modified.Quantity.ToString, modified.Company})
        b.LicenseDate = #2026-06-01#
        Assert.Equal(#2026-06-01#, Assert.Single(Ask(RequestType.v2018_ModifyLicenseDate, customer, New Request With {.v2018data = L(b)})).LicenseDate)
        a.isActive = False
        Ask(RequestType.v2018_SetActivation, customer, New Request With {.v2018data = L(a)})
        ' After a is deactivated, only b is left among the active codes.
        Assert.Equal(b.GUID, Assert.Single(Ask(RequestType.GetCustomerLicenseKeys, customer)).GUID)
    End Sub

    <Fact>
    Public Sub V2018MergeThenRemove()
        Dim customer = Guid.NewGuid.ToString
        Dim a = Create(customer, "inv", "art-a", 1), b = Create(customer, "inv", "art-b", 2), c = Create(customer, "inv", "art-c", 3)
        PhoneOf(b, "phone")
        ' Merging a into b's place: quantities 1 + 2 give 3, b's phone moves to a, and the answer
        ' holds only a.
        Dim merged = Assert.Single(Ask(RequestType.v2018_MergeLicenses, customer, New Request With {.v2018data = L(a, b)}))
        Assert.Equal({a.GUID, "3", "phone"}, {merged.GUID, merged.Quantity.ToString, Assert.Single(merged.LicenseCodesPhoneIDs).PhoneId})
        ' b was deleted, leaving a and c.
        Assert.Equal(2, CType(Ask(RequestType.GetCustomerLicenseKeys_all, customer), List(Of LicenseCode)).Count)

        ' The removed codes are re-read after deletion, so the answer is empty.
        Assert.Empty(Ask(RequestType.v2018_RemoveLicense, customer, New Request With {.v2018data = L(a, c)}))
        Assert.Empty(Ask(RequestType.GetCustomerLicenseKeys_all, customer))
        ' b's key is checked too: its phone moved to a and was then deleted together with a.
        Assert.Empty(Db("SELECT * FROM LicenseCodesPhones WHERE LicenseKey IN (@p0, @p1)", a.LicenseKey, b.LicenseKey).Rows)
    End Sub

    <Fact>
    Public Sub EmptyCustomerOrBodyAnswersNothingAndChangesNothing()
        Dim count = Db("SELECT COUNT(*) FROM ShopLicenses").Rows(0)(0)
        ' An empty customer is expected to create nothing and to answer nothing.
        Assert.Null(Create("", "inv", "art", 1))
        ' An empty body is expected to give an empty answer as well.
        Assert.Empty(Post("services/licensing.aspx", {}))
        Assert.Equal(count, Db("SELECT COUNT(*) FROM ShopLicenses").Rows(0)(0))
    End Sub
End Class
