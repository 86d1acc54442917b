Imports System.Web.Http
Imports R_AuthProviderCommon.Attributes

Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)
        ' Attribute routes of the controllers, and the conventional route for the actions that
        ' have none (AuthController.Token, StorageController, JokulCheckout.MailCreateReservation).
        config.MapHttpAttributeRoutes()
        config.Routes.MapHttpRoute(
            name:="DefaultApi",
            routeTemplate:="api/{controller}/{id}",
            defaults:=New With {.id = RouteParameter.Optional}
        )

        ' The HMAC filter of AuthController.Token reads the client secrets through AuthService.
        HMACAuthenticationAttribute.SetClientSecretProvider(New AuthService())

        ' Every action sits behind the public token unless it carries <OverrideAuthorization>.
        config.Filters.Add(New R_PublicAuthorizationAttribute())

        config.MessageHandlers.Add(New FastCgiHeaderHandler())
    End Sub
End Module
