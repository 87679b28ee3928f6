Imports System.Web

Namespace Seminars.Handlers
Public Class SeminarFileUpload
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' True lets one instance serve many requests; the handler keeps no fields, so no state is
    ''' shared between uploads.
    ''' </summary>
    ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim fileDTO As New SeminarEventFileDTO
        With fileDTO
            ' Only the first posted file is handled. A request with no files gets an empty
            ' response with no content type set.
            If context.Request.Files.Count > 0 Then
                .filename = context.Request.Files(0).FileName
                .mime_type = context.Request.Files(0).ContentType

                ' The whole upload is buffered in memory to produce the single byte array that the
                ' DTO carries.
                Using ms As New System.IO.MemoryStream
                    context.Request.Files(0).InputStream.CopyTo(ms)
                    fileDTO.data = ms.ToArray()
                End Using

                'Upload Data
                Dim service As New Services.SeminarEventFileService
                ' Save returns the stored file's metadata, and that object becomes the JSON reply.
                Dim uploadInfo As SeminarEventFileMetadataDTO = service.Save(fileDTO)

                'Response Changes
                Dim serializer As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(SeminarEventFileMetadataDTO))
                context.Response.ContentType = "application/json"
                ' The serializer writes the metadata's data contract straight into the response
                ' stream.
                serializer.WriteObject(context.Response.OutputStream, uploadInfo)
            End If
        End With
    End Sub
End Class
End Namespace
