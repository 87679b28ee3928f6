Imports ITSC.Core.Data
Imports ITSC.Core.Data.Mappers
Imports GARROLIX.Events.DataMappers
Imports GARROLIX.Events.Persistence
Imports GARROLIX.Events.Seminars.Persistence
Imports GARROLIX.Events.Data
Imports System.Data
Imports System.Data.SqlClient

Namespace Seminars.Services

    '''<summary>
    ''' SeminarEventFileService does not currently implement a WCF contract. It is intended to be used by data
    ''' binding providers such as the ASP.NET ObjectDataSource control. This should help maintain a clean separation
    ''' between service and persistence code, and our presentation code.
    ''' </summary>
    Public Class SeminarEventFileService
        ''' <summary>
        ''' Reads go through dao and are mapped by MapperFactory, while writes go through Persister.
        ''' </summary>
        Private dao As DBDao = New DaoEvents
        Private ReadOnly Persister As SeminarEventFileDTOPersister = New SeminarEventFileDTOPersister()
        Public ReadOnly MapperFactory As IDataMapperFactory = New EventsMapperFactory()

        Public Function Save(ByRef entity As SeminarEventFileDTO) As SeminarEventFileMetadataDTO
            ' The persister's return value is used as the new file's fileID. The stored row is
            ' then read back, so the caller gets its metadata, including the computed file size.
            Dim newID As Integer = Persister.Save(entity)
            Return GetMetadataDTO(newID)
        End Function

        Public Sub Save(ByRef entity As SeminarEventFileMetadataDTO)
            Persister.Save(entity)
        End Sub

        Public Sub Save(ByVal entity As SeminarEventFileListDTO)
            Persister.Save(entity)
        End Sub

        Public Function GetFileData(ByVal fileID As Int32) As SeminarEventFileData
            ' Only this query returns the file contents. The metadata queries compute the size on
            ' the server instead.
            Dim cmd As IDbCommand = dao.GetDbCommand("SELECT [data] FROM [Seminars].[files] WHERE fileID=@fileID;")
            cmd.Parameters.Add(dao.CreateParameter("@fileID", fileID))
            Return dao.GetSingle(Of SeminarEventFileData)(cmd, MapperFactory)
        End Function

        Public Function GetMetadataDTO(ByVal uniqueID As Int32) As SeminarEventFileMetadataDTO
            ' file_size is len([data]) cast to int and computed in the query, so reading metadata
            ' does not transfer the file bytes. GetSingle receives the row for one fileID.
            Dim cmd = dao.GetDbCommand("SELECT [fileID],[eventID],[link_text],[filename],[mime_type], CAST(len([data]) AS int) AS file_size FROM [Seminars].[files] WHERE fileID=@uniqueID;")
            cmd.Parameters.Add(dao.CreateParameter("@uniqueID", uniqueID))
            Return dao.GetSingle(Of SeminarEventFileMetadataDTO)(cmd, MapperFactory)
        End Function

        Public Function GetMetadataByEvent(ByVal eventID As Int32) As IList(Of SeminarEventFileMetadataDTO)
            ' Gives one metadata entry per file row of the event, with the same computed size
            ' column as GetMetadataDTO.
            Dim cmd = dao.GetDbCommand("SELECT [fileID],[eventID],[link_text],[filename],[mime_type], CAST(len([data]) AS int) AS file_size FROM [Seminars].[files] AS [files] WHERE eventID=@eventID;")
            cmd.Parameters.Add(dao.CreateParameter("@eventID", eventID))
            Return dao.GetList(Of SeminarEventFileMetadataDTO)(cmd, MapperFactory)
        End Function


        Public Sub Maintenance()
            Persister.Maintenance()
        End Sub

    End Class

End Namespace
