Namespace HelpersLicenseForm
    Public Module Formatting
        ' The key in dash-separated groups of four.
        Public Function FormatCode(code As String) As String
            Return Text.RegularExpressions.Regex.Replace(code, "(.{4})(?!$)", "$1-")
        End Function

        ' The same with all but the last group masked.
        Public Function FormatCodeHidden(code As String) As String
            Return Text.RegularExpressions.Regex.Replace(FormatCode(code), "[^-](?=.*-)", "X")
        End Function
    End Module
End Namespace
