Imports Swashbuckle.Swagger
Imports System.Web.Http.Description

''' <summary>
''' Swashbuckle operation filter that documents three required identity headers. It does so only for
''' operations whose controller or action carries SwaggerRequiredHeaderAttribute, the reverse of the
''' opt-out used for Authorization.
''' </summary>
Public Class AddRequiredHeaderParameter
    Implements IOperationFilter
    Public Sub Apply(poOperation As Operation, poSchemaRegistry As SchemaRegistry, poApiDescription As ApiDescription) Implements IOperationFilter.Apply

        ' Unmarked operations are left unchanged, so the headers appear only where the attribute
        ' is applied.
        If poApiDescription.GetControllerAndActionAttributes(Of SwaggerRequiredHeaderAttribute).Count < 1 Then
            Exit Sub
        End If

        ' Swashbuckle leaves the list null for operations without parameters, so it is created
        ' here.
        If poOperation.parameters Is Nothing Then
            poOperation.parameters = New List(Of Parameter)()
        End If

        poOperation.parameters.Add(New Parameter() With {
                                 .name = "CCUSTOMER_ID",
                                 .[in] = "header",
                                 .type = "string",
                                 .description = "Tenant Id",
                                 .required = True
                                 })

        ' The shown authorization filter reads only CLIENT_ID and CCUSTOMER_ID from headers. It
        ' takes the application id from the API info lookup instead.
        poOperation.parameters.Add(New Parameter() With {
                                 .name = "CAPPLICATION_ID",
                                 .[in] = "header",
                                 .type = "string",
                                 .description = "Application Id",
                                 .required = True
                                 })

        poOperation.parameters.Add(New Parameter() With {
                                 .name = "CLIENT_ID",
                                 .[in] = "header",
                                 .type = "string",
                                 .description = "Client Id",
                                 .required = True
                                 })

    End Sub
End Class

''' <summary>
''' Marker attribute with no members; AddRequiredHeaderParameter tests only for its presence.
''' </summary>
Public Class SwaggerRequiredHeaderAttribute
    Inherits Attribute
End Class
