Imports System.Web.Http

Public Module WebApiConfig
    ''' <summary>
    ''' Attribute routes are mapped before the conventional route; in that route the project segment
    ''' comes before "api", so "/acme/api/desk/5" binds project "acme", controller Desk and id "5".
    ''' </summary>
    Public Sub Register(ByVal config As HttpConfiguration)
        ' Web API routes
        config.MapHttpAttributeRoutes()

        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="{project}/api/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )
        ' The JSON formatter also claims text/html and multipart/form-data, so requests using
        ' those types get JSON back.
        config.Formatters.JsonFormatter.SupportedMediaTypes.Add(New System.Net.Http.Headers.MediaTypeHeaderValue("text/html"))

        config.Formatters.JsonFormatter.SupportedMediaTypes.Add(New System.Net.Http.Headers.MediaTypeHeaderValue("multipart/form-data"))

    End Sub
End Module
