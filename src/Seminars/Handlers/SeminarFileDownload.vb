Imports System.Web

Namespace Seminars.Handlers
Public Class SeminarFileDownload
    Implements System.Web.IHttpHandler

    ''' <summary>
    ''' True lets ASP.NET serve many requests with one instance; the handler holds no fields, so
    ''' nothing carries over between requests.
    ''' </summary>
    ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' fileID is read from the query string, and Convert.ToInt32 throws FormatException when the
    ''' value is not numeric.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        'Logic Request
        Dim fileID As Integer = Convert.ToInt32(context.Request.QueryString("fileID").ToString())

        'Get File MetaData
        Dim fileService As New Services.SeminarEventFileService
		' The metadata supplies only the download filename; the bytes come from the separate
		' GetFileData call below.
		Dim fileInfo As SeminarEventFileMetadataDTO = fileService.GetMetadataDTO(fileID)

		'Get File Data
		Dim fileData As SeminarEventFileData = fileService.GetFileData(fileID)

        'Response Logic
        context.Response.Clear()

        'Send File With Streaming 
        '========================
        context.Response.ContentType = "application/octet-stream"
        ' With an attachment disposition the browser saves the file instead of showing it. The
        ' quotes keep names with spaces intact.
        context.Response.AddHeader("Content-Disposition", "attachment;filename=""" & fileInfo.filename & """")
        context.Response.OutputStream.Write(fileData.data, 0, fileData.data.Length)

        'End
        '===
        context.Response.Flush()
        ' Flush sends the buffered bytes before Close ends the response.
        context.Response.Close()
    End Sub
End Class
End Namespace
