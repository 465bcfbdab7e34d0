' The start: web.config maps the service's pages here.
Public Class StartHandler
    Implements Web.IHttpHandler

    ''' <summary>
    ''' True lets ASP.NET reuse one instance for many requests; the class keeps no state per
    ''' request.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean = True Implements Web.IHttpHandler.IsReusable

    Public Sub ProcessRequest(context As Web.HttpContext) Implements Web.IHttpHandler.ProcessRequest
        ' Dispatch uses only the lower-cased file name, so any folder and any casing reach the
        ' same page; other names write nothing here.
        Select Case IO.Path.GetFileName(context.Request.FilePath).ToLower
            Case "quickvalidation.aspx"
                global_quickvalidation.ResponsePage()
            Case "licensing.aspx"
                Global_services_licensing.Response.ResponseCustomerLicenseKeys()
            Case "allshoplicenses.aspx"
                Global_services_licensing.Response.DevTemp.ResponseAllShopLicenses()
        End Select
    End Sub
End Class
