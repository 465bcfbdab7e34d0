Namespace HelpersAutoprov
    Public Module DB
        ''' <summary>
        ''' Enum.ToString gives the member's name, e.g. ProfileParams gives "ProfileParams", so each
        ''' member must match its table name exactly.
        ''' </summary>
        Public Function GetTableName(table As AutoprovConsts.dbTables) As String
            Return table.ToString
        End Function
    End Module

    Public Module Profiles
        Public Function GetProfile(schemeGUID As String) As AutoprovLibs.v2.Structures.AutoprovProfile
            ' Reads the list that SetApplicationGlobalVariable stores; it is found only if that
            ' was called with this same name.
            Dim profiles As List(Of AutoprovLibs.v2.Structures.AutoprovProfile) = Web.HttpContext.Current.Application("AppVarName_Profiles")
            ' The ?. gives Nothing when no list was ever stored; Find gives Nothing when no
            ' scheme's GUID equals schemeGUID, and the first match when several do.
            Return profiles?.Find(Function(profile) profile.Scheme.GUID = schemeGUID)
        End Function
    End Module

    Public Module Application
        ' Loads the schemes with their params from the database into the application variable.
        Public Sub SetApplicationGlobalVariable(name As String, reload As Boolean)
            ' All param rows are read in one query and matched to each scheme in memory below, so
            ' the work grows as schemes times params.
            Dim params = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(GetTableName(AutoprovConsts.dbTables.ProfileParams), "", "")
            Dim profiles As New List(Of AutoprovLibs.v2.Structures.AutoprovProfile)
            Dim schemes = HelpersObnorelPublic.SQL2.SELECT_FROM_TABLE(GetTableName(AutoprovConsts.dbTables.ProfileSchemes), "", "")
            For Each scheme In HelpersObnorelPublic.Data.DataTableToList(Of AutoprovLibs.v2.Structures.ProfileScheme)(schemes)
                Dim profile As New AutoprovLibs.v2.Structures.AutoprovProfile With {.Scheme = scheme}
                For Each row As DataRow In params.Rows
                    ' A param belongs to a scheme when its SchemeGUID column equals the scheme's
                    ' GUID; params whose SchemeGUID matches no scheme are dropped.
                    If row("SchemeGUID") = scheme.GUID Then profile.AprParams.Add(New PhoneParams.AprParam With {.Name = row("Name"), .Value = row("Value")})
                Next
                profiles.Add(profile)
            Next
            ' The list is assigned only once it is complete, so a reader of this variable never
            ' sees a half-built list.
            Web.HttpContext.Current.Application(name) = profiles
        End Sub
    End Module
End Namespace

Namespace HelpersAutoprov.PhoneParams
    Public Class AprParam
        Public Property Name As String
        Public Property Value As String
    End Class
End Namespace
