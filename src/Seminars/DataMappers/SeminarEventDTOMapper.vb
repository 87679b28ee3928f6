Namespace Seminars.DataMappers
''' <summary>
''' Maps a [Seminars].[events] row into the DTO used for editing. Ordinals come from the first reader
''' passed to Map; null columns keep the new object's defaults.
''' </summary>
Friend Class SeminarEventDTOMapper
    Implements ITSC.Core.Data.Mappers.IDataMapper

    ''' <summary>
    ''' Set once the ordinals are cached; from then on Map reuses the first reader's column
    ''' positions, so one instance must not be shared between result sets whose columns come in a
    ''' different order.
    ''' </summary>
    Private m_isInitialized As Boolean = False
    ''' <summary>
    ''' Each ordinal is a column position looked up by name once, letting Map read every later row
    ''' by index.
    ''' </summary>
    Private m_ordinal_eventID As Integer
    Private m_ordinal_seminarID As Integer
    Private m_ordinal_title As Integer
    Private m_ordinal_presenter As Integer
    Private m_ordinal_presenter_info As Integer
    Private m_ordinal_presenter_institution As Integer
    Private m_ordinal_presenter_dept As Integer
    Private m_ordinal_startDate As Integer
    Private m_ordinal_endDate As Integer
    Private m_ordinal_location As Integer
    Private m_ordinal_abstract As Integer
    Private m_ordinal_isCancelled As Integer
    Private m_ordinal_diffDay As Integer
    Private m_ordinal_sequence As Integer
    Private m_ordinal_uid As Integer
    Private m_ordinal_is_job_market As Integer
    Private m_ordinal_photo_id As Integer

    ''' <summary>
    ''' The flag is set only after PopulateOrdinals returns; if a column is missing, GetOrdinal
    ''' throws IndexOutOfRangeException, the flag stays False and the next Map looks the names up
    ''' again.
    ''' </summary>
    Private Sub InitializeMapper(ByVal reader As IDataReader)
        PopulateOrdinals(reader)
        m_isInitialized = True
    End Sub

    ''' <summary>
    ''' Every one of these 17 columns must be in the result set, including any the caller will not
    ''' use. Being public, this can also re-read positions from a new reader without resetting the
    ''' flag.
    ''' </summary>
    Public Sub PopulateOrdinals(reader As IDataReader)
        m_ordinal_eventID = reader.GetOrdinal("eventID")
        m_ordinal_seminarID = reader.GetOrdinal("seminarID")
        m_ordinal_title = reader.GetOrdinal("title")
        m_ordinal_presenter = reader.GetOrdinal("presenter")
        m_ordinal_presenter_info = reader.GetOrdinal("presenter_info")
        m_ordinal_presenter_institution = reader.GetOrdinal("presenter_institution")
        m_ordinal_presenter_dept = reader.GetOrdinal("presenter_dept")
        m_ordinal_startDate = reader.GetOrdinal("startDate")
        m_ordinal_endDate = reader.GetOrdinal("endDate")
        m_ordinal_location = reader.GetOrdinal("location")
        m_ordinal_abstract = reader.GetOrdinal("abstract")
        m_ordinal_isCancelled = reader.GetOrdinal("isCancelled")
        m_ordinal_diffDay = reader.GetOrdinal("diffDay")
        m_ordinal_sequence = reader.GetOrdinal("sequence")
        m_ordinal_uid = reader.GetOrdinal("uid")
        m_ordinal_is_job_market = reader.GetOrdinal("is_job_market")
        m_ordinal_photo_id = reader.GetOrdinal("photo_id")
    End Sub

    Public Function Map(ByVal reader As IDataReader) As Object Implements ITSC.Core.Data.Mappers.IDataMapper.Map
        If Not m_isInitialized Then InitializeMapper(reader)

        ' A new object is built for every row; Map reads only the current row and never calls
        ' Read, so the caller advances the reader.
        Dim obj As New SeminarEventDTO
        With obj
            ' With SqlClient's reader the typed getters do not convert: eventID and photo_id must
            ' be int, seminarID and sequence smallint, uid a uniqueidentifier and the flags bit,
            ' or the read throws InvalidCastException.
            If Not reader.IsDBNull(m_ordinal_eventID) Then .eventID = reader.GetInt32(m_ordinal_eventID)
            If Not reader.IsDBNull(m_ordinal_seminarID) Then .seminarID = reader.GetInt16(m_ordinal_seminarID)
            If Not reader.IsDBNull(m_ordinal_title) Then .title = reader.GetString(m_ordinal_title)
            If Not reader.IsDBNull(m_ordinal_presenter) Then .presenter = reader.GetString(m_ordinal_presenter)
            If Not reader.IsDBNull(m_ordinal_presenter_info) Then .presenter_info = reader.GetString(m_ordinal_presenter_info)
            If Not reader.IsDBNull(m_ordinal_presenter_institution) Then .presenter_institution = reader.GetString(m_ordinal_presenter_institution)
            If Not reader.IsDBNull(m_ordinal_presenter_dept) Then .presenter_dept = reader.GetString(m_ordinal_presenter_dept)
            If Not reader.IsDBNull(m_ordinal_startDate) Then .startDate = reader.GetDateTime(m_ordinal_startDate)
            If Not reader.IsDBNull(m_ordinal_endDate) Then .endDate = reader.GetDateTime(m_ordinal_endDate)
            If Not reader.IsDBNull(m_ordinal_location) Then .location = reader.GetString(m_ordinal_location)
            If Not reader.IsDBNull(m_ordinal_abstract) Then .abstract = reader.GetString(m_ordinal_abstract)
            If Not reader.IsDBNull(m_ordinal_isCancelled) Then .isCancelled = reader.GetBoolean(m_ordinal_isCancelled)
            If Not reader.IsDBNull(m_ordinal_diffDay) Then .diffDay = reader.GetBoolean(m_ordinal_diffDay)
            If Not reader.IsDBNull(m_ordinal_sequence) Then .sequence = reader.GetInt16(m_ordinal_sequence)
            If Not reader.IsDBNull(m_ordinal_uid) Then .uid = reader.GetGuid(m_ordinal_uid)
            If Not reader.IsDBNull(m_ordinal_is_job_market) Then .is_job_market = reader.GetBoolean(m_ordinal_is_job_market)
            ' A NULL photo_id leaves the Nullable without a value, which the persister's
            ' AddParameters turns back into a typed NULL on save.
            If Not reader.IsDBNull(m_ordinal_photo_id) Then .photo_id = reader.GetInt32(m_ordinal_photo_id)
        End With

        Return obj
    End Function
End Class
End Namespace
