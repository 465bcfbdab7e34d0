Imports Xunit

Public Class QuickValidationTests
    <Fact>
    Public Sub NoQueryStringAnswersException1001()
        Dim answer = Xml.Linq.XDocument.Parse(GetPage("quickvalidation.aspx"))
        Assert.Equal("Cloud_Provisioning", answer.Root.Name.LocalName)
        Assert.Equal("1001", answer.Root.Element("Exceptions").Element("Exception").Attribute("code").Value)
    End Sub
End Class
