' Stand-in for the maker's AutoprovLibs library, which can't be had: only the members this project calls.
' No server licence is made here: Application("AppVarName_License") stays empty.
Namespace AutoprovLibs.ServerLicense
    Public Class Lic
        Public saltKey As String
    End Class
End Namespace

Namespace AutoprovLibs.v1.KeysLicense.Autoprovisioning
    Public Class JugglerKey
        Public Property GUID As String
        Public Property CustomerNumber As String
        Public Property LicenseKey As String
        Public Property IsActive As Boolean
        Public Property Deleted As Boolean
        Public Property IsTestKey As Boolean
        Public Property ValidUntil As Date
        Public Property PhoneIDs As New List(Of AutoprovSharedLibs.Structures.LicenseCodesPhoneID)
    End Class
End Namespace

Namespace AutoprovLibs.v2.Structures
    Public Class ProfileScheme
        Public Property GUID As String
        Public Property Description As String
        Public Property active As Boolean
        Public Property validUntil As Date
    End Class

    Public Class AutoprovProfile
        Public Scheme As ProfileScheme
        Public AprParams As New List(Of HelpersAutoprov.PhoneParams.AprParam)
    End Class
End Namespace
