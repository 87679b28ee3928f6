Namespace Seminars.DataMappers
''' <summary>
''' Maps a file's metadata columns, from [Seminars].[files] or from a [Seminars].[vw_events] row. Ordinals come from the first reader
''' passed to Map; null columns keep the new object's defaults.
''' </summary>
Friend Class SeminarEventFileMetadataDTOMapper
    Implements ITSC.Core.Data.Mappers.IDataMapper

    ''' <summary>
    ''' Set once ordinals are cached from the first reader; since these columns can come from
    ''' [Seminars].[files] or from a vw_events row, each differently shaped result set needs its own
    ''' mapper instance.
    ''' </summary>
    Private m_isInitialized As Boolean = False
    Private m_ordinal_fileID As Integer
    Private m_ordinal_eventID As Integer
    Private m_ordinal_link_text As Integer
    Private m_ordinal_filename As Integer
    Private m_ordinal_mime_type As Integer
    Private m_ordinal_file_size As Integer

    Private Sub InitializeMapper(ByVal reader As IDataReader)
        PopulateOrdinals(reader)
        m_isInitialized = True
    End Sub

    ''' <summary>
    ''' All six columns must be present under exactly these names, or GetOrdinal throws and the flag
    ''' stays False.
    ''' </summary>
    Public Sub PopulateOrdinals(reader As IDataReader)
        m_ordinal_fileID = reader.GetOrdinal("fileID")
        m_ordinal_eventID = reader.GetOrdinal("eventID")
        m_ordinal_link_text = reader.GetOrdinal("link_text")
        m_ordinal_filename = reader.GetOrdinal("filename")
        m_ordinal_mime_type = reader.GetOrdinal("mime_type")
        m_ordinal_file_size = reader.GetOrdinal("file_size")
    End Sub

    Public Function Map(ByVal reader As IDataReader) As Object Implements ITSC.Core.Data.Mappers.IDataMapper.Map
        If Not m_isInitialized Then InitializeMapper(reader)

        ' A fresh DTO per row, so a NULL column never carries over a value from the previous row.
        Dim obj As New SeminarEventFileMetadataDTO
        With obj
            If Not reader.IsDBNull(m_ordinal_fileID) Then .fileID = reader.GetInt32(m_ordinal_fileID)
            If Not reader.IsDBNull(m_ordinal_eventID) Then .eventID = reader.GetInt32(m_ordinal_eventID)
            If Not reader.IsDBNull(m_ordinal_link_text) Then .link_text = reader.GetString(m_ordinal_link_text)
            If Not reader.IsDBNull(m_ordinal_filename) Then .filename = reader.GetString(m_ordinal_filename)
            If Not reader.IsDBNull(m_ordinal_mime_type) Then .mime_type = reader.GetString(m_ordinal_mime_type)
            ' file_size is read with GetInt32, so the column must be int; a bigint column would
            ' fail with InvalidCastException.
            If Not reader.IsDBNull(m_ordinal_file_size) Then .file_size = reader.GetInt32(m_ordinal_file_size)
        End With

        Return obj
    End Function
End Class
End Namespace
