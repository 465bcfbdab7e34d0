Imports System.Web.HttpContext

''' <summary>
''' Container for licensing request handlers; every handler here is Shared, so no instance of either
''' class is needed.
''' </summary>
Public Class Global_services_licensing
Public Class Response

    ''' <summary>
    ''' Chains error messages instead of throwing: the current exception becomes the InnerException
    ''' of a new one, so the newest message is outermost. For example, "Empty Session ID" followed
    ''' by "Wrong request type" yields an outer "Wrong request type" whose InnerException is "Empty
    ''' Session ID". ByRef lets the caller's member receive the new head of the chain, which starts
    ''' from Nothing.
    ''' </summary>
    Private Shared Sub AddException(ByRef rootException As System.Exception, ByVal newExceptionMessage As String)
        rootException = New System.Exception(newExceptionMessage, rootException)
    End Sub

    Public Class DevTemp
        ''' <summary>
        ''' Reads the session id from the query string and derives the encryption key from it. It
        ''' then decrypts and checks the request body, loads the licenses with their phone rows, and
        ''' always writes an encrypted reply. Failures are never thrown to the client; they
        ''' accumulate in resobj.Exception, and later checks still run so that several messages can
        ''' be chained.
        ''' </summary>
        Public Shared Sub ResponseAllShopLicenses()
            Dim resobj As New AutoprovSharedLibs.Structures.Response.AllShopLicenses
            Dim sessionid As String = Current.Request.QueryString("sessionid")

            ' An empty session id only records an error. Processing continues, but the database
            ' work below is skipped because Exception is no longer Nothing.
            If sessionid = "" Then
                AddException(resobj.Exception, "Empty Session ID")
            End If

            Dim key = AutoprovSharedLibs.Helpers.GenerateEncryptionKey(sessionid)

            Dim dataStream = Current.Request.InputStream

            ' A Nothing stream is recorded here and still reaches the conversion below. There,
            ' reading Length fails, and the outer Catch adds a second message.
            If dataStream Is Nothing OrElse dataStream.Length = 0 Then
                AddException(resobj.Exception, "Empty request data http input stream")
            End If

            ' These defaults remain only when deserialization fails, and in that case Exception is
            ' set, so they are never used for a query.
            Dim limit As Integer = 0
            Dim importAll As Boolean = False

            Dim data() As Byte = Nothing
            Try
                data = HelpersObnorelPublic.InOut.StreamToByteArray(dataStream, dataStream.Length)
                If data Is Nothing OrElse data.Length = 0 Then
                    AddException(resobj.Exception, "Empty request data bytes")
                Else
                    Try
                        Dim req As AutoprovSharedLibs.Structures.Request.AllShopLicenses = _
                            HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovSharedLibs.Structures.Request.AllShopLicenses)(data, True, key)
                        ' The decrypted request must carry the same key that the server derived
                        ' from the session id. This ties the body to the session named in the
                        ' query string.
                        If req.SaltKeyMatch <> key Then
                            AddException(resobj.Exception, "Salt key does not match")
                        End If
                        If req.RequestType <> AutoprovSharedLibs.Structures.RequestType.GetAllShopLicenses Then
                            AddException(resobj.Exception, "Wrong request type")
                        End If
                        ' Limit and ImportAll are copied even when the salt or type checks fail.
                        ' They matter only if no error was chained.
                        limit = req.Limit
                        importAll = req.ImportAll
                    Catch ex As Exception
                        AddException(resobj.Exception, "Could not deserialize request data")
                    End Try
                End If
            Catch ex As Exception
                AddException(resobj.Exception, "Empty request data (Unable to convert input stream to bytes)")
            End Try

            ' The database is touched only when every check above passed without adding an
            ' exception.
            If resobj.Exception Is Nothing Then
                Dim tn = HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.ShopLicenses)
                Dim whereLicenses As String = "LENGTH(ShopInvoiceGUID)>0"
                ' Without ImportAll, the query is narrowed to the fixed customer numbers listed.
                ' With ImportAll, every license row with a non-empty ShopInvoiceGUID qualifies.
                If Not importAll Then
                    whereLicenses &= " AND " + _
                        "LENGTH(ShopInvoiceGUID)>0 AND CustomerNumber IN (4060000, 4330871, 4163872, 4162784, 4339609, 4162217)"
                End If
                ' Newest licenses come first, by LicenseDate descending, capped by the Limit value
                ' from the request.
                Dim dt = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(tn, "*", "LicenseDate", HelpersObnorelPublic.SQL2.OrderBY.DESC, whereLicenses, limit)
                Dim licenses As List(Of AutoprovSharedLibs.Structures.LicenseCode) = HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCode)(dt)

                ' The keys are collected so that all phone rows can be fetched in one query rather
                ' than one query per license.
                Dim licensekeys As New ArrayList(licenses.Select(Function(x) x.LicenseKey).ToArray)
                ' An empty key list becomes the condition FALSE, which returns no phone rows and
                ' avoids an empty IN () clause. Keys A and B give LicenseKey IN ('A','B').
                Dim wherePhones As String = If(licensekeys.Count = 0, "FALSE", String.Format("LicenseKey IN ({0})",
                                                        HelpersObnorelPublic.Common.ArrayToString(licensekeys, ",", "'", "'")))
                Dim dtPhones = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(HelpersAutoprov.DB.GetTableName(AutoprovConsts.dbTables.LicenseCodesPhones),
                                                 wherePhones, "")
                Dim phones As List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID) = HelpersObnorelPublic.Data.DataTableToList(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)(dtPhones)

                ' Phones are matched to licenses by LicenseKey. FindAll returns an empty list
                ' rather than Nothing for a license without phones.
                For Each license In licenses
                    license.LicenseCodesPhoneIDs = phones.FindAll(Function(x) x.LicenseKey = license.LicenseKey)
                Next

                resobj.LicenseCodes = licenses
            End If

            ' The reply is encrypted with the session-derived key whether or not errors occurred,
            ' so the client can decrypt it and inspect the chained Exception.
            Dim responseData As Byte() = HelpersObnorelPublic.Data.SerializeObject(resobj, True, key)
            HelpersObnorelPublic.HTTP.ResponseBYTE(responseData, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.Download, Nothing)
        End Sub

    End Class

    ''' <summary>
    ''' Decrypts the request body with the fixed SessionID key and dispatches on RequestType to
    ''' Queries2.ShopLicenses. It writes the resulting bytes as a download. When the body is empty,
    ''' the request object is Nothing, ShopCustomerGUID is empty, or the request type produces no
    ''' data, nothing is written at all. Unlike the DevTemp handler, exceptions here are not caught.
    ''' </summary>
    Public Shared Sub ResponseCustomerLicenseKeys()
        Dim SessionID As String = "YOUR_SHARED_SESSION_KEY"
        ' The byte count comes from the request's ContentLength, not from the stream's Length.
        Dim requestData() As Byte = HelpersObnorelPublic.InOut.StreamToByteArray(Current.Request.InputStream, Current.Request.ContentLength)
        If requestData IsNot Nothing AndAlso requestData.Length > 0 Then
            Dim reqobj As AutoprovSharedLibs.Structures.Licensing.Request = HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovSharedLibs.Structures.Licensing.Request)(requestData, True, SessionID)
            If reqobj IsNot Nothing Then
                Dim shopCustomerGUID As String = reqobj.ShopCustomerGUID
                ' String comparison with > "" is true for any non-empty value. A Nothing GUID
                ' compares equal to "" and is rejected.
                If shopCustomerGUID > "" Then
                    ' This stays Nothing for the clear, update and unregister cases and for
                    ' unmatched types, and in those cases no reply body is written.
                    Dim responseData As Byte() = Nothing
                    Select Case reqobj.RequestType
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.ClearRedondantLicenseCodes
                            Queries2.ShopLicenses.ClearRedondantLicenseCodes(shopCustomerGUID)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKeys
                            Dim licenses As List(Of AutoprovSharedLibs.Structures.LicenseCode) = Queries2.ShopLicenses.GetCustomerLicenseKeys(shopCustomerGUID)
                            ' List results are encrypted with the same fixed key that was used to
                            ' read the request.
                            responseData = HelpersObnorelPublic.Data.SerializeList(Of AutoprovSharedLibs.Structures.LicenseCode)(licenses, True, SessionID)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKeys_all
                            Dim licenses As List(Of AutoprovSharedLibs.Structures.LicenseCode) = Queries2.ShopLicenses.GetCustomerLicenseKeys_All(shopCustomerGUID)
                            responseData = HelpersObnorelPublic.Data.SerializeList(Of AutoprovSharedLibs.Structures.LicenseCode)(licenses, True, SessionID)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKeysPhoneIDs
                            Dim PhoneIDs As List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID) = Queries2.ShopLicenses.GetCustomerLicenseKeysPhoneIDs(shopCustomerGUID, reqobj.LicenseKey)
                            responseData = HelpersObnorelPublic.Data.SerializeList(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)(PhoneIDs, True, SessionID)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKey
                            Dim license As AutoprovSharedLibs.Structures.LicenseCode = Queries2.ShopLicenses.GetCustomerLicenseKey(
                                shopCustomerGUID,
                                reqobj.ShopInvoiceGUID,
                                reqobj.ArticleGUID,
                                reqobj.LicenseDate,
                                reqobj.invoiceGUIDs)
                            responseData = HelpersObnorelPublic.Data.SerializeObject(Of AutoprovSharedLibs.Structures.LicenseCode)(license, True, SessionID)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetCustomerLicenseKey_v2
                            Dim license As AutoprovSharedLibs.Structures.LicenseCode = Queries2.ShopLicenses.GetCustomerLicenseKey_v2(
                                    shopCustomerGUID,
                                    reqobj.invoiceGUIDs,
                                    reqobj.articleGUIDs,
                                    reqobj.LicenseDate,
                                    reqobj.ValidUntil,
                                    reqobj.CustomerNumber,
                                    reqobj.InvoiceNumber,
                                    reqobj.BrandIndex,
                                    reqobj.SchemeGUID,
                                    reqobj.Quantity,
                                    reqobj.Firstname,
                                    reqobj.Lastname,
                                    reqobj.Company
                                )
                            responseData = HelpersObnorelPublic.Data.SerializeObject(Of AutoprovSharedLibs.Structures.LicenseCode)(license, True, SessionID)
                        ' This case queries by InternCustomerGUID. ShopCustomerGUID is still
                        ' required to reach it but is not passed on.
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.GetAllShopLicenses
                            Dim licensecodes = Queries2.ShopLicenses.GetAllShopLicenseCodes(reqobj.InternCustomerGUID)
                            responseData = HelpersObnorelPublic.Data.SerializeObject(Of List(Of AutoprovSharedLibs.Structures.LicenseCode))(licensecodes, True, SessionID)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.CreateCustomerLicenseKey
                            Dim license As AutoprovSharedLibs.Structures.LicenseCode = Queries2.ShopLicenses.CreateCustomerLicenseKey(
                                shopCustomerGUID,
                                reqobj.ShopInvoiceGUID,
                                reqobj.ArticleGUID,
                                reqobj.CustomerNumber,
                                reqobj.InvoiceNumber,
                                reqobj.isActive,
                                reqobj.BrandIndex,
                                reqobj.SchemeGUID,
                                reqobj.LicenseDate,
                                reqobj.ValidUntil,
                                reqobj.Quantity,
                                reqobj.Firstname,
                                reqobj.Lastname,
                                reqobj.Company)
                            responseData = HelpersObnorelPublic.Data.SerializeObject(Of AutoprovSharedLibs.Structures.LicenseCode)(license, True, SessionID)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.UpdateCustomerLicenseCode
                            Queries2.ShopLicenses.UpdateCustomerLicenseCode(
                                shopCustomerGUID,
                                reqobj.ShopInvoiceGUID,
                                reqobj.ArticleGUID,
                                reqobj.LicenseDate,
                                reqobj.ValidUntil,
                                reqobj.Quantity)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.UnregisterPhone
                            ' Only PhoneIdGUID is used here; the customer GUID is checked above
                            ' but not passed.
                            Queries2.ShopLicenses.UnregisterPhone(reqobj.PhoneIdGUID)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_UpdateLicense
                            ' The v2018 cases receive bytes already produced by Queries2 and write
                            ' them unchanged, without serializing them again here.
                            responseData = Queries2.ShopLicenses.v2018_UpdateLicense(reqobj.v2018data)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_ModifyQuantity
                            responseData = Queries2.ShopLicenses.v2018_ModifyQuantity(reqobj.v2018data)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_ModifyLicenseDate
                            responseData = Queries2.ShopLicenses.v2018_ModifyLicenseDate(reqobj.v2018data)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_MergeLicenses
                            responseData = Queries2.ShopLicenses.v2018_MergeLicenses(reqobj.v2018data)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_SetActivation
                            responseData = Queries2.ShopLicenses.v2018_SetLicenseActivation(reqobj.v2018data)
                        Case AutoprovSharedLibs.Structures.Licensing.RequestType.v2018_RemoveLicense
                            responseData = Queries2.ShopLicenses.v2018_RemoveLicense(reqobj.v2018data)
                    End Select

                    ' An empty result produces no response body. The client then receives whatever
                    ' the framework sends by default.
                    If responseData IsNot Nothing AndAlso responseData.Length > 0 Then
                        HelpersObnorelPublic.HTTP.ResponseBYTE(responseData, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.Download, Nothing, False)
                    End If
                End If
            End If
        End If
    End Sub


End Class
End Class
