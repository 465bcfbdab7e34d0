' Stand-in for the maker's AutoprovSharedLibs library, which can't be had: only the members this project calls.
Namespace AutoprovSharedLibs
    Public Module Helpers
        Public Function GenerateEncryptionKey(sessionid As String) As String
            Return HelpersObnorelPublic.Crypt.MD5.MD5Hash(sessionid & "", HelpersObnorelPublic.Crypt.MD5.MD5Format.NoSeparators)
        End Function
    End Module
End Namespace

Namespace AutoprovSharedLibs.Structures
    <Serializable> Public Class LicenseCode
        Public Property GUID As String
        Public Property LicenseKey As String
        Public Property ShopCustomerGUID As String
        Public Property InternCustomerGUID As String
        Public Property ShopInvoiceGUID As String
        Public Property ArticleGUID As String
        Public Property CustomerNumber As Integer
        Public Property InvoiceNumber As String
        Public Property isActive As Boolean
        Public Property BrandIndex As Integer
        Public Property SchemeGUID As String
        Public Property LicenseDate As Date
        Public Property ValidUntil As Date
        Public Property Quantity As Integer
        Public Property Firstname As String
        Public Property Lastname As String
        Public Property Company As String
        Public Property LicenseCodesPhoneIDs As New List(Of LicenseCodesPhoneID)
    End Class

    <Serializable> Public Class LicenseCodesPhoneID
        Public Property GUID As String
        Public Property LicenseKey As String
        Public Property PhoneId As String
    End Class

    Public Enum RequestType
        GetAllShopLicenses
    End Enum

    Namespace Request
        <Serializable> Public Class AllShopLicenses
            Public SaltKeyMatch As String
            Public RequestType As RequestType
            Public Limit As Integer
            Public ImportAll As Boolean
        End Class
    End Namespace

    Namespace Response
        <Serializable> Public Class AllShopLicenses
            Public Exception As Exception
            Public LicenseCodes As List(Of LicenseCode)
        End Class
    End Namespace

    Namespace Licensing
        Public Enum RequestType
            GetCustomerLicenseKeys
            GetCustomerLicenseKeys_all
            GetCustomerLicenseKeysPhoneIDs
            GetCustomerLicenseKey
            GetCustomerLicenseKey_v2
            GetAllShopLicenses
            CreateCustomerLicenseKey
            UpdateCustomerLicenseCode
            UnregisterPhone
            ClearRedondantLicenseCodes
            v2018_UpdateLicense
            v2018_ModifyQuantity
            v2018_ModifyLicenseDate
            v2018_MergeLicenses
            v2018_SetActivation
            v2018_RemoveLicense
        End Enum

        ' The request carries the fields of the licence code it is about.
        <Serializable> Public Class Request
            Inherits LicenseCode
            Public RequestType As RequestType
            Public invoiceGUIDs As List(Of String)
            Public articleGUIDs As List(Of String)
            Public PhoneIdGUID As String
            Public v2018data As List(Of LicenseCode)
        End Class
    End Namespace
End Namespace
