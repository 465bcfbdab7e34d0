Imports Xunit
Imports AutoprovLibs.v1.KeysLicense.Autoprovisioning

Public Class RenderPotentialActivationKeysTests
    ''' <summary>
    ''' The header, button and add-new texts asserted below come from these labels.
    ''' </summary>
    Private ReadOnly Renderer As New RenderPotentialActivationKeys(New RenderPotentialActivationKeys.c_labels("Header", "Customer", "Key", "Valid until", "Activate", "Expired", "Add new"))

    ''' <summary>
    ''' Builds an active key for one phone, with its GUID derived from the customer number and a
    ''' 12-letter license key so that masking and grouping show up.
    ''' </summary>
    Private Function Key(customerNumber As String, isTestKey As Boolean, phoneId As String, Optional deleted As Boolean = False) As JugglerKey
        Return New JugglerKey With {.GUID = "g" & customerNumber, .CustomerNumber = customerNumber, .LicenseKey = "ABCDEFGHIJKL", .IsActive = True, .Deleted = deleted, .IsTestKey = isTestKey,
            .ValidUntil = #2020-05-06 07:08#, .PhoneIDs = {New AutoprovSharedLibs.Structures.LicenseCodesPhoneID With {.PhoneId = phoneId}}.ToList}
    End Function

    <Fact>
    Public Sub DrawsTheActiveKeysOfThePhone()
        Dim wrapper As New Web.UI.HtmlControls.HtmlGenericControl("div")
        ' Of the four keys, only 101 and 102 belong to phone-1 and are not deleted. Splitting on
        ' <tr> therefore gives the text before the first row, one more piece, and one piece per
        ' key.
        Renderer.DrawPotentialActivationKey("phone-1", wrapper, {Key("101", True, "phone-1"), Key("102", False, "phone-1"), Key("103", False, "phone-2"), Key("104", False, "phone-1", True)}.ToList)
        Dim html As New IO.StringWriter
        wrapper.RenderControl(New Web.UI.HtmlTextWriter(html))
        Dim rows = html.ToString.Split({"<tr>"}, StringSplitOptions.None)
        Assert.Equal(4, rows.Length)
        Assert.Contains("<div>Header</div>", rows(0))
        ' Test key 101 shows its full key in groups of four, a disabled Expired button and its
        ' date in a red cell. Key 102 shows only its last four characters, an Activate button and
        ' an infinity sign.
        Assert.Matches("<td>101</td><td>ABCD-EFGH-IJKL</td><td><button disabled=""disabled""[^>]*>Expired</button></td><td class="" red"">2020-05-06 07:08</td>", rows(2))
        Assert.Matches("<td>102</td><td>XXXX-XXXX-IJKL</td><td><button class=""[^>]*>Activate</button></td><td>&infin;</td>", rows(3))
        Assert.Contains("btn_deactivateLicense"" data-dismis=""modal"">Add new</div>", rows(3))
    End Sub

    <Fact>
    Public Sub NoActiveKeyLeavesTheWrapper()
        Dim wrapper As New Web.UI.HtmlControls.HtmlGenericControl("div")
        Dim before As New Web.UI.LiteralControl("before")
        wrapper.Controls.Add(before)
        Renderer.DrawPotentialActivationKey("phone-1", wrapper, {Key("104", False, "phone-1", True)}.ToList)
        ' With only a deleted key nothing is drawn, so the wrapper still holds exactly the one
        ' control added before.
        Assert.Same(before, Assert.Single(wrapper.Controls))
    End Sub
End Class
