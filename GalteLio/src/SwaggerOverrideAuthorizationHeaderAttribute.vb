Imports Swashbuckle.Swagger
Imports System.Web.Http.Description

''' <summary>
''' Swashbuckle operation filter that adds an optional Authorization header, prefilled with "Bearer
''' ", to every documented operation. Operations whose controller or action carries
''' SwaggerOverrideAuthorizationHeaderAttribute are skipped.
''' </summary>
Public Class AddAuthorizationHeaderParameter
    Implements IOperationFilter
    Public Sub Apply(poOperation As Operation, poSchemaRegistry As SchemaRegistry, poApiDescription As ApiDescription) Implements IOperationFilter.Apply
        If poApiDescription.GetControllerAndActionAttributes(Of SwaggerOverrideAuthorizationHeaderAttribute).Count() > 0 Then Return
        ' An operation with no parameters has a null list, so one is created before adding.
        If poOperation.parameters Is Nothing Then
            poOperation.parameters = New List(Of Parameter)()
        End If
        poOperation.parameters.Add(New Parameter() With {
                                 .name = "Authorization",
                                 .[in] = "header",
                                 .type = "string",
                                 .description = "access token",
                                 .required = False,
                                  .[default] = "Bearer "
                                 })
    End Sub
End Class


''' <summary>
''' Marker attribute with no members; its presence alone makes AddAuthorizationHeaderParameter skip
''' an operation.
''' </summary>
Public Class SwaggerOverrideAuthorizationHeaderAttribute
    Inherits Attribute
End Class
