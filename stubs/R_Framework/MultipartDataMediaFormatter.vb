' Stand-in for the third-party package MultipartDataMediaFormatter (not served by the package mirror).
' FormMultipartEncodedMediaTypeFormatter reads a multipart/form-data body into a new instance of the
' action's parameter type: each part fills the public property named like the part (case-insensitive);
' text parts are converted to the property's type, file parts go into a Byte() property (a String
' property gets their text). It writes nothing (CanWriteType is False).
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Formatting
Imports System.Net.Http.Headers
Imports System.Reflection

Namespace MultipartDataMediaFormatter.Infrastructure
    ''' <summary>Settings of the formatter (none are needed by this stand-in).</summary>
    Public Class MultipartFormatterSettings
    End Class
End Namespace

Namespace MultipartDataMediaFormatter

    Public Class FormMultipartEncodedMediaTypeFormatter
        Inherits MediaTypeFormatter

        Private ReadOnly _oSettings As Infrastructure.MultipartFormatterSettings

        Public Sub New(settings As Infrastructure.MultipartFormatterSettings)
            _oSettings = If(settings, New Infrastructure.MultipartFormatterSettings())
            SupportedMediaTypes.Add(New MediaTypeHeaderValue("multipart/form-data"))
        End Sub

        Public Overrides Function CanReadType(type As Type) As Boolean
            Return type IsNot Nothing AndAlso type.IsClass AndAlso type IsNot GetType(String) AndAlso
                   type.GetConstructor(Type.EmptyTypes) IsNot Nothing
        End Function

        Public Overrides Function CanWriteType(type As Type) As Boolean
            Return False
        End Function

        Public Overrides Async Function ReadFromStreamAsync(type As Type, readStream As Stream, content As HttpContent,
                                                             formatterLogger As IFormatterLogger) As Task(Of Object)
            Dim loProvider As MultipartMemoryStreamProvider
            Dim loResult As Object = Activator.CreateInstance(type)
            Dim lcName As String
            Dim loProp As PropertyInfo
            Dim laData As Byte()
            Dim llFile As Boolean

            If content Is Nothing OrElse Not content.IsMimeMultipartContent() Then Return loResult
            loProvider = Await content.ReadAsMultipartAsync(New MultipartMemoryStreamProvider()).ConfigureAwait(False)

            For Each loPart As HttpContent In loProvider.Contents
                If loPart.Headers.ContentDisposition Is Nothing Then Continue For
                lcName = If(loPart.Headers.ContentDisposition.Name, "").Trim().Trim(""""c)
                If lcName = "" Then Continue For
                loProp = type.GetProperty(lcName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If loProp Is Nothing OrElse Not loProp.CanWrite Then Continue For

                laData = Await loPart.ReadAsByteArrayAsync().ConfigureAwait(False)
                llFile = Not String.IsNullOrEmpty(loPart.Headers.ContentDisposition.FileName) OrElse
                         Not String.IsNullOrEmpty(loPart.Headers.ContentDisposition.FileNameStar)
                Try
                    If loProp.PropertyType Is GetType(Byte()) Then
                        loProp.SetValue(loResult, laData, Nothing)
                    ElseIf loProp.PropertyType Is GetType(String) Then
                        loProp.SetValue(loResult, System.Text.Encoding.UTF8.GetString(laData), Nothing)
                    ElseIf Not llFile Then
                        loProp.SetValue(loResult, R_Common.R_Utility.ConvertValue(System.Text.Encoding.UTF8.GetString(laData), loProp.PropertyType), Nothing)
                    End If
                Catch ex As Exception
                    If formatterLogger IsNot Nothing Then
                        formatterLogger.LogError(lcName, ex)
                    Else
                        Throw
                    End If
                End Try
            Next
            Return loResult
        End Function
    End Class

End Namespace
