Imports AutoprovSharedLibs.Structures

Namespace Queries2
    Public Module ShopLicenses
        ''' <summary>
        ''' The columns a full update writes. Each name must also be a LicenseCode property, because
        ''' UpdateFields reads its value with CallByName. GUID and LicenseKey are absent: they
        ''' identify the row and are set by the INSERT.
        ''' </summary>
        Private ReadOnly LicenseFields As String() = {"ShopCustomerGUID", "InternCustomerGUID", "ShopInvoiceGUID", "ArticleGUID", "CustomerNumber", "InvoiceNumber", "isActive", "BrandIndex", "SchemeGUID", "LicenseDate", "ValidUntil", "Quantity", "Firstname", "Lastname", "Company"}

        ' Runs the statements with @p0, @p1, ... bound to the values; answers the rows of the first select.
        Private Function Run(sql As String, ParamArray values() As Object) As DataTable
            ' Each call makes a new connection; the adapter's Fill opens a closed connection and
            ' closes it again, so callers never manage connections.
            Dim command As New MySqlConnector.MySqlCommand(sql, New MySqlConnector.MySqlConnection(Web.Configuration.WebConfigurationManager.AppSettings("ConnectionString")))
            For i = 0 To values.Length - 1
                ' Names follow position: values(0) binds @p0, values(1) binds @p1, so a where
                ' clause can use one value twice by naming it twice.
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim result As New DataTable
            ' Fill runs every statement in sql, so UPDATE and DELETE batches also go through here;
            ' statements that return no rows leave result empty.
            Call New MySqlConnector.MySqlDataAdapter(command).Fill(result)
            Return result
        End Function

        ' A list for FIND_IN_SET.
        Private Function SetOf(values As IEnumerable(Of String)) As String
            ' FIND_IN_SET matches whole comma-separated items, e.g. {"a","b"} gives "a,b", in
            ' which "b" is found; Nothing gives "", in which no row matches; a value that contains
            ' a comma would be split in two.
            Return If(values Is Nothing, "", String.Join(",", values))
        End Function

        Private Function Keys(licenses As IEnumerable(Of LicenseCode)) As String
            ' All keys are joined into one string bound as one parameter, so any number of
            ' licenses needs only one placeholder.
            Return SetOf(licenses.Select(Function(license) license.LicenseKey))
        End Function

        Private Function PhoneIDs(where As String, ParamArray values() As Object) As List(Of LicenseCodesPhoneID)
            ' The where text is spliced into the SQL; callers keep their values in placeholders
            ' and pass them here as values.
            Return HelpersObnorelPublic.Data.DataTableToList(Of LicenseCodesPhoneID)(Run("SELECT * FROM LicenseCodesPhones WHERE " & where, values))
        End Function

        ' The licenses that match where, each with its phone IDs.
        Private Function Licenses(where As String, ParamArray values() As Object) As List(Of LicenseCode)
            Dim list = HelpersObnorelPublic.Data.DataTableToList(Of LicenseCode)(Run("SELECT * FROM ShopLicenses WHERE " & where, values))
            ' The phone query nests the same where as a subquery with the same values, so the
            ' placeholders keep their positions: two queries in all, whatever the number of
            ' licenses.
            Dim phones = PhoneIDs("LicenseKey IN (SELECT LicenseKey FROM ShopLicenses WHERE " & where & ")", values)
            For Each license In list
                ' Each license gets only the phones with its key; a license without phones gets an
                ' empty list, because FindAll never returns Nothing.
                license.LicenseCodesPhoneIDs = phones.FindAll(Function(phone) phone.LicenseKey = license.LicenseKey)
            Next
            Return list
        End Function

        ' The licenses as stored now, serialized.
        Private Function Stored(list As IEnumerable(Of LicenseCode)) As Byte()
            ' The rows are re-read by key instead of serializing list itself, so the bytes show
            ' the database after the change; keys whose rows are gone are simply absent.
            Return HelpersObnorelPublic.Data.SerializeObject(Licenses("FIND_IN_SET(LicenseKey, @p0)", Keys(list)))
        End Function

        ' Writes the named fields of each license, found by its LicenseKey.
        Private Function UpdateFields(licenses As List(Of LicenseCode), ParamArray fields() As String) As Byte()
            For Each license In licenses
                ' For fields {"Quantity"} this runs "UPDATE ShopLicenses SET Quantity = @p1 WHERE
                ' LicenseKey = @p0", with @p0 the key and @p1 the property value; there is one
                ' UPDATE per license, and columns that are not named keep their stored values.
                Run("UPDATE ShopLicenses SET " & String.Join(", ", fields.Select(Function(field, i) field & " = @p" & (i + 1))) & " WHERE LicenseKey = @p0",
                    New Object() {license.LicenseKey}.Concat(fields.Select(Function(field) CallByName(license, field, CallType.Get))).ToArray)
            Next
            Return Stored(licenses)
        End Function

        Public Function GetCustomerLicenseKeys(shopCustomerGUID As String) As List(Of LicenseCode)
            ' isActive is used as a boolean condition, so inactive codes are left out;
            ' GetCustomerLicenseKeys_All keeps them.
            Return Licenses("ShopCustomerGUID = @p0 AND isActive", shopCustomerGUID)
        End Function

        Public Function GetCustomerLicenseKeys_All(shopCustomerGUID As String) As List(Of LicenseCode)
            Return Licenses("ShopCustomerGUID = @p0", shopCustomerGUID)
        End Function

        Public Function GetCustomerLicenseKeysPhoneIDs(shopCustomerGUID As String, licenseKey As String) As List(Of LicenseCodesPhoneID)
            ' The subquery also requires the key to belong to shopCustomerGUID, so another
            ' customer's key gives an empty list.
            Return PhoneIDs("LicenseKey = @p1 AND LicenseKey IN (SELECT LicenseKey FROM ShopLicenses WHERE ShopCustomerGUID = @p0)", shopCustomerGUID, licenseKey)
        End Function

        Public Function GetCustomerLicenseKey(shopCustomerGUID As String, shopInvoiceGUID As String, articleGUID As String, licenseDate As Date, invoiceGUIDs As List(Of String)) As LicenseCode
            ' A code matches on the single invoice or on any of invoiceGUIDs, and only if its
            ' LicenseDate is on or before licenseDate; FirstOrDefault gives Nothing when none
            ' match and the first returned row when several do.
            Return Licenses("ShopCustomerGUID = @p0 AND (ShopInvoiceGUID = @p1 OR FIND_IN_SET(ShopInvoiceGUID, @p2)) AND ArticleGUID = @p3 AND LicenseDate <= @p4",
                            shopCustomerGUID, shopInvoiceGUID, SetOf(invoiceGUIDs), articleGUID, licenseDate).FirstOrDefault
        End Function

        Public Function GetCustomerLicenseKey_v2(shopCustomerGUID As String, invoiceGUIDs As List(Of String), articleGUIDs As List(Of String), licenseDate As Date, validUntil As Date, customerNumber As Integer, invoiceNumber As String, brandIndex As Integer, schemeGUID As String, quantity As Integer, firstname As String, lastname As String, company As String) As LicenseCode
            ' Unlike GetCustomerLicenseKey, there is no date condition; invoice and article are
            ' each checked against their whole list.
            Dim found = Licenses("ShopCustomerGUID = @p0 AND FIND_IN_SET(ShopInvoiceGUID, @p1) AND FIND_IN_SET(ArticleGUID, @p2)", shopCustomerGUID, SetOf(invoiceGUIDs), SetOf(articleGUIDs)).FirstOrDefault
            ' When nothing is found, a new active code is made from the first invoice and the
            ' first article, so both lists must be non-empty; e.g. invoices {inv-2, inv-3} create
            ' a code for inv-2.
            Return If(found, CreateCustomerLicenseKey(shopCustomerGUID, invoiceGUIDs(0), articleGUIDs(0), customerNumber, invoiceNumber, True, brandIndex, schemeGUID, licenseDate, validUntil, quantity, firstname, lastname, company))
        End Function

        Public Function GetAllShopLicenseCodes(internCustomerGUID As String) As List(Of LicenseCode)
            Return Licenses("InternCustomerGUID = @p0", internCustomerGUID)
        End Function

        Public Function CreateCustomerLicenseKey(shopCustomerGUID As String, shopInvoiceGUID As String, articleGUID As String, customerNumber As Integer, invoiceNumber As String, isActive As Boolean, brandIndex As Integer, schemeGUID As String, licenseDate As Date, validUntil As Date, quantity As Integer, firstname As String, lastname As String, company As String) As LicenseCode
            ' LicenseKey is the first 16 hex digits of a fresh GUID in upper case, so it has 16
            ' characters from 0-9 and A-F; a second GUID identifies the row.
            Dim license As New LicenseCode With {.GUID = Guid.NewGuid.ToString, .LicenseKey = Guid.NewGuid.ToString("N").Substring(0, 16).ToUpper,
                .ShopCustomerGUID = shopCustomerGUID, .ShopInvoiceGUID = shopInvoiceGUID, .ArticleGUID = articleGUID, .CustomerNumber = customerNumber,
                .InvoiceNumber = invoiceNumber, .isActive = isActive, .BrandIndex = brandIndex, .SchemeGUID = schemeGUID, .LicenseDate = licenseDate,
                .ValidUntil = validUntil, .Quantity = quantity, .Firstname = firstname, .Lastname = lastname, .Company = company}
            ' The row is first inserted with only its identifiers; UpdateFields then writes every
            ' column in LicenseFields by key, so insert and update share one column list.
            Run("INSERT INTO ShopLicenses (GUID, LicenseKey) VALUES (@p0, @p1)", license.GUID, license.LicenseKey)
            UpdateFields(New List(Of LicenseCode) From {license}, LicenseFields)
            ' Reading back by GUID returns the code as stored, with its phone list.
            Return Licenses("GUID = @p0", license.GUID)(0)
        End Function

        Public Sub UpdateCustomerLicenseCode(shopCustomerGUID As String, shopInvoiceGUID As String, articleGUID As String, licenseDate As Date, validUntil As Date, quantity As Integer)
            ' This changes every code of that customer, invoice and article, not just one; the
            ' dates and the quantity bind to @p3 to @p5, after the three keys.
            Run("UPDATE ShopLicenses SET LicenseDate = @p3, ValidUntil = @p4, Quantity = @p5 WHERE ShopCustomerGUID = @p0 AND ShopInvoiceGUID = @p1 AND ArticleGUID = @p2",
                shopCustomerGUID, shopInvoiceGUID, articleGUID, licenseDate, validUntil, quantity)
        End Sub

        Public Sub UnregisterPhone(phoneIdGUID As String)
            ' Deletes by the phone row's GUID, not by phone ID; an unknown GUID deletes nothing.
            Run("DELETE FROM LicenseCodesPhones WHERE GUID = @p0", phoneIdGUID)
        End Sub

        ' Deletes the codes that repeat an earlier one of the same invoice and article, with their phones.
        Public Sub ClearRedondantLicenseCodes(shopCustomerGUID As String)
            ' A code is deleted when another code with the same customer, invoice and article has
            ' a smaller (LicenseDate, GUID) pair. Comparing the pair breaks date ties by GUID, so
            ' exactly one code per group survives; e.g. of Jan 1 and Feb 1, the Feb 1 code goes.
            ' The LEFT JOIN takes that code's phones with it, and still deletes codes that have no
            ' phones.
            Run("DELETE redundant, phone FROM ShopLicenses redundant " &
                "JOIN ShopLicenses earlier ON earlier.ShopCustomerGUID = redundant.ShopCustomerGUID AND earlier.ShopInvoiceGUID = redundant.ShopInvoiceGUID " &
                "AND earlier.ArticleGUID = redundant.ArticleGUID AND (earlier.LicenseDate, earlier.GUID) < (redundant.LicenseDate, redundant.GUID) " &
                "LEFT JOIN LicenseCodesPhones phone ON phone.LicenseKey = redundant.LicenseKey WHERE redundant.ShopCustomerGUID = @p0", shopCustomerGUID)
        End Sub

        Public Function v2018_UpdateLicense(licenses As List(Of LicenseCode)) As Byte()
            ' Writes every LicenseFields column of each code by its key, InternCustomerGUID
            ' included.
            Return UpdateFields(licenses, LicenseFields)
        End Function

        Public Function v2018_ModifyQuantity(licenses As List(Of LicenseCode)) As Byte()
            ' Only Quantity is written; other changed properties of the passed codes are ignored,
            ' and the returned rows show their stored values.
            Return UpdateFields(licenses, "Quantity")
        End Function

        Public Function v2018_ModifyLicenseDate(licenses As List(Of LicenseCode)) As Byte()
            Return UpdateFields(licenses, "LicenseDate")
        End Function

        Public Function v2018_SetLicenseActivation(licenses As List(Of LicenseCode)) As Byte()
            ' Writes only isActive; a code set inactive drops out of GetCustomerLicenseKeys.
            Return UpdateFields(licenses, "isActive")
        End Function

        ' The rest merge into the first: quantities add up, phones move over, the rest are deleted.
        Public Function v2018_MergeLicenses(licenses As List(Of LicenseCode)) As Byte()
            For Each license In licenses.Skip(1)
                ' For each later license, its quantity is added to the first license's quantity
                ' and its phones are re-pointed to the first license's key, both in one batch;
                ' e.g. quantities 1 and 2 merge into 3.
                Run("UPDATE ShopLicenses target, ShopLicenses merged SET target.Quantity = target.Quantity + merged.Quantity WHERE target.LicenseKey = @p0 AND merged.LicenseKey = @p1; " &
                    "UPDATE LicenseCodesPhones SET LicenseKey = @p0 WHERE LicenseKey = @p1", licenses(0).LicenseKey, license.LicenseKey)
            Next
            ' Deletion comes only after every quantity and phone has moved, so the merged codes
            ' have no phones left and only their rows go.
            v2018_RemoveLicense(licenses.Skip(1).ToList)
            ' Only the first code is returned; with an empty list both Skip(1) and Take(1) are
            ' empty, so licenses(0) is never read.
            Return Stored(licenses.Take(1))
        End Function

        Public Function v2018_RemoveLicense(licenses As List(Of LicenseCode)) As Byte()
            ' Phones are deleted before codes, both matched by the same key list bound once as
            ' @p0.
            Run("DELETE FROM LicenseCodesPhones WHERE FIND_IN_SET(LicenseKey, @p0); DELETE FROM ShopLicenses WHERE FIND_IN_SET(LicenseKey, @p0)", Keys(licenses))
            ' The rows are already gone, so the re-read gives nothing for the deleted keys.
            Return Stored(licenses)
        End Function
    End Module
End Namespace
