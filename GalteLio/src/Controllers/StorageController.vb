Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Http
Imports R_Storage
Imports R_StorageCommon

Namespace Controllers
    Public Class StorageController
        Inherits ApiController

        ''' <summary>
        ''' Anonymous GET that returns a stored file's bytes. Any failure, including a read error,
        ''' becomes a 404, so callers cannot tell a missing id from a failed read.
        ''' </summary>
        <OverrideAuthorization>
        <HttpGet()>
        Public Function DownloadFileByStorageId(ByVal pcParameter As String) As HttpResponseMessage
            Try
                Dim loRtn As R_ReadResult
                Dim lcFileDownload As String
                Dim memoryStream As System.IO.MemoryStream

                ' The id is trimmed before lookup. A Nothing pcParameter throws here and ends in
                ' the 404 from the Catch.
                loRtn = R_StorageUtility.ReadFile(New R_ReadParameter With {.StorageId = pcParameter.Trim()}, "R_StorageConnectionString")

                If loRtn Is Nothing Then
                    Return Request.CreateResponse(HttpStatusCode.NotFound)
                End If

                ' The file name and extension are trimmed and joined: for example, "invoice " and
                ' "pdf" give invoice.pdf, whose extension MimeMapping maps to application/pdf.
                lcFileDownload = $"{ loRtn.FileName.Trim() }.{ loRtn.FileExtension.Trim() }"

                Dim lcContentType As String = MimeMapping.GetMimeMapping(lcFileDownload)
                memoryStream = New IO.MemoryStream(loRtn.Data)
                If memoryStream Is Nothing Then
                    Return Request.CreateResponse(HttpStatusCode.NotFound)
                End If
                ' Rewinds so StreamContent sends from the first byte.
                memoryStream.Position = 0
                Dim result = New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StreamContent(memoryStream)}
                ' Inline asks the browser to display the file when it can, with FileName used as
                ' the name if the file is saved.
                result.Content.Headers.ContentDisposition = New ContentDispositionHeaderValue("inline")
                result.Content.Headers.ContentDisposition.FileName = lcFileDownload
                result.Content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue(lcContentType)
                result.Content.Headers.ContentLength = memoryStream.Length

                Return result

            Catch ex As Exception
                Return Request.CreateResponse(HttpStatusCode.NotFound)

            End Try
        End Function


    End Class
End Namespace
