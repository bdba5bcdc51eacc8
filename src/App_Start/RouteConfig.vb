Imports System.Web.Mvc
Imports System.Web.Routing

Public Module RouteConfig
    Public Sub RegisterRoutes(ByVal routes As RouteCollection)
        ' Requests for .axd resources, with any trailing path, skip MVC routing here and are left
        ' to their own handlers.
        routes.IgnoreRoute("{resource}.axd/{*pathInfo}")
        ' A bare root path falls back to Home/Index, and the id segment may be left off.
        routes.MapRoute(
            name:="Default",
            url:="{controller}/{action}/{id}",
            defaults:=New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional}
        )
    End Sub
End Module
