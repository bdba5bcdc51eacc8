Imports System.Web.Http
Imports System.Web.Mvc
Imports System.Web.Routing

Public Class WebApiApplication
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start()
        ' Web API routes are registered before MVC routes, so a URL matching both reaches Web API.
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)
        RouteConfig.RegisterRoutes(RouteTable.Routes)
    End Sub
End Class
