Imports System.Data.SqlClient

Namespace Seminars.DataMappers
<Obsolete("Use SeminarEventFileDataMapper instead")>
Friend Class SeminarEventFileDTOMapper
    Implements ITSC.Core.Data.Mappers.IDataMapper

    ''' <summary>
    ''' Set by the first Map call. Later calls reuse the cached ordinals, so one mapper instance
    ''' expects every reader it gets to have the same column layout.
    ''' </summary>
    Private m_isInitialized As Boolean = False

    Private m_ordinal_fileID As Integer
    Private m_ordinal_eventID As Integer
    Private m_ordinal_filename As Integer
    Private m_ordinal_mime_type As Integer
    Private m_ordinal_data As Integer
    Private m_ordinal_link_text As Integer

    Private Sub InitializeMapper(ByVal reader As IDataReader)
		PopulateOrdinals(reader)
        m_isInitialized = True
    End Sub

	''' <summary>
	''' Looks up only filename, mime_type and data by column name. GetOrdinal fails when one of
	''' these columns is missing from the reader.
	''' </summary>
	Public Sub PopulateOrdinals(reader As IDataReader)
		m_ordinal_filename = reader.GetOrdinal("filename")
		m_ordinal_mime_type = reader.GetOrdinal("mime_type")
		m_ordinal_data = reader.GetOrdinal("data")
	End Sub

    Public Function Map(ByVal reader As IDataReader) As Object Implements ITSC.Core.Data.Mappers.IDataMapper.Map
        If Not m_isInitialized Then InitializeMapper(reader)

        Dim out As New SeminarEventFileDTO

        With out
            ' A NULL column leaves the empty string that the SeminarEventFileDTO constructor set.
            If Not reader.IsDBNull(m_ordinal_filename) Then .filename = reader.GetString(m_ordinal_filename)
            If Not reader.IsDBNull(m_ordinal_mime_type) Then .mime_type = reader.GetString(m_ordinal_mime_type)

            ' A NULL data column leaves data as Nothing, so file_size on the result reads 0.
            If Not reader.IsDBNull(m_ordinal_data) Then
                ' Calling GetBytes with a Nothing buffer returns the field's byte length. For
                ' example, a 1,024-byte value gives length 1024 and an array indexed 0 to 1023,
                ' which the second call fills from offset 0.
                Dim length As Integer = CInt(reader.GetBytes(m_ordinal_data, 0, Nothing, 0, 0))
                .data = New Byte(length - 1) {}
                reader.GetBytes(m_ordinal_data, 0, .data, 0, length)
            End If
        End With

        Return out
    End Function
End Class
End Namespace
