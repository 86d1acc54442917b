Imports System.Web.Mvc
Imports System.Web.Routing

''' <summary>
''' Sets up MVC routing: requests for .axd resources are left to their handlers, and other paths map
''' as controller/action with an optional id.
''' </summary>
Public Module RouteConfig
    Public Sub RegisterRoutes(ByVal routes As RouteCollection)
        routes.IgnoreRoute("{resource}.axd/{*pathInfo}")
        ' The MVC route that reaches JokulController (Jokul/notify).
        routes.MapRoute(
            name:="Default",
            url:="{controller}/{action}/{id}",
            defaults:=New With {.id = UrlParameter.Optional}
        )
    End Sub
End Module
