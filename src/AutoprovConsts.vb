''' <summary>
''' Lists the database tables; GetTableName uses each member's name verbatim as the table name.
''' </summary>
Public Class AutoprovConsts
    Public Enum dbTables
        ShopLicenses
        LicenseCodesPhones
        ProfileSchemes
        ProfileParams
    End Enum
End Class
