Namespace Seminars.DataMappers
''' <summary>
''' Maps a [Seminars].[vw_events] row into an event with its seminar's fields. Files are added by the caller. Ordinals come from the first reader
''' passed to Map; null columns keep the new object's defaults.
''' </summary>
Friend Class SeminarEventMapper
    Implements ITSC.Core.Data.Mappers.IDataMapper

    ''' <summary>
    ''' Set once ordinals are cached; later readers must return these columns in the same positions
    ''' as the first one.
    ''' </summary>
    Private m_isInitialized As Boolean = False
    ''' <summary>
    ''' One ordinal per view column, 23 in all; each must exist in the first reader or
    ''' PopulateOrdinals throws.
    ''' </summary>
    Private m_ordinal_uid As Integer
    Private m_ordinal_startDate As Integer
    Private m_ordinal_endDate As Integer
    Private m_ordinal_seminarID As Integer
    Private m_ordinal_sequence As Integer
    ''' <summary>
    ''' Column and property names differ in places: seminar_sort feeds SeminarSortIndex, diffDay
    ''' IsDifferentDay, slug SeminarSlug, tm_add DateCreated and tm_update DateModified.
    ''' </summary>
    Private m_ordinal_seminar_sort As Integer
    Private m_ordinal_eventID As Integer
    Private m_ordinal_isCancelled As Integer
    Private m_ordinal_diffDay As Integer
    Private m_ordinal_title As Integer
    Private m_ordinal_abstract As Integer
    Private m_ordinal_presenter As Integer
    Private m_ordinal_presenter_info As Integer
    Private m_ordinal_presenter_institution As Integer
    Private m_ordinal_presenter_dept As Integer
    Private m_ordinal_is_job_market As Integer
    Private m_ordinal_location As Integer
    Private m_ordinal_seminar_title As Integer
    Private m_ordinal_seminar_short_title As Integer
    Private m_ordinal_slug As Integer
    Private m_ordinal_photo_id As Integer
    Private m_ordinal_tm_add As Integer
    Private m_ordinal_tm_update As Integer

    Private Sub InitializeMapper(ByVal reader As IDataReader)
        PopulateOrdinals(reader)
        m_isInitialized = True
    End Sub

    ''' <summary>
    ''' The order of these lookups does not matter; each only records where the named column sits in
    ''' the reader.
    ''' </summary>
    Public Sub PopulateOrdinals(reader As IDataReader)
        m_ordinal_uid = reader.GetOrdinal("uid")
        m_ordinal_startDate = reader.GetOrdinal("startDate")
        m_ordinal_endDate = reader.GetOrdinal("endDate")
        m_ordinal_seminarID = reader.GetOrdinal("seminarID")
        m_ordinal_sequence = reader.GetOrdinal("sequence")
        m_ordinal_seminar_sort = reader.GetOrdinal("seminar_sort")
        m_ordinal_eventID = reader.GetOrdinal("eventID")
        m_ordinal_isCancelled = reader.GetOrdinal("isCancelled")
        m_ordinal_diffDay = reader.GetOrdinal("diffDay")
        m_ordinal_title = reader.GetOrdinal("title")
        m_ordinal_abstract = reader.GetOrdinal("abstract")
        m_ordinal_presenter = reader.GetOrdinal("presenter")
        m_ordinal_presenter_info = reader.GetOrdinal("presenter_info")
        m_ordinal_presenter_institution = reader.GetOrdinal("presenter_institution")
        m_ordinal_presenter_dept = reader.GetOrdinal("presenter_dept")
        m_ordinal_is_job_market = reader.GetOrdinal("is_job_market")
        m_ordinal_location = reader.GetOrdinal("location")
        m_ordinal_seminar_title = reader.GetOrdinal("seminar_title")
        m_ordinal_seminar_short_title = reader.GetOrdinal("seminar_short_title")
        m_ordinal_slug = reader.GetOrdinal("slug")
        m_ordinal_photo_id = reader.GetOrdinal("photo_id")
        m_ordinal_tm_add = reader.GetOrdinal("tm_add")
        m_ordinal_tm_update = reader.GetOrdinal("tm_update")
    End Sub

    ''' <summary>
    ''' Map reads only the reader's current row and never advances it; the caller's Read loop does
    ''' that.
    ''' </summary>
    Public Function Map(ByVal reader As IDataReader) As Object Implements ITSC.Core.Data.Mappers.IDataMapper.Map
        If Not m_isInitialized Then InitializeMapper(reader)

        Dim obj As New SeminarEvent
        With obj
            ' uid must be a uniqueidentifier column for GetGuid; a NULL leaves the UID default.
            If Not reader.IsDBNull(m_ordinal_uid) Then .UID = reader.GetGuid(m_ordinal_uid)
            If Not reader.IsDBNull(m_ordinal_startDate) Then .StartDate = reader.GetDateTime(m_ordinal_startDate)
            If Not reader.IsDBNull(m_ordinal_endDate) Then .EndDate = reader.GetDateTime(m_ordinal_endDate)
            ' seminarID, sequence and seminar_sort are read as smallint and eventID and photo_id
            ' as int; with SqlClient's reader a column of another integer width throws
            ' InvalidCastException rather than converting.
            If Not reader.IsDBNull(m_ordinal_seminarID) Then .SeminarID = reader.GetInt16(m_ordinal_seminarID)
            If Not reader.IsDBNull(m_ordinal_sequence) Then .Sequence = reader.GetInt16(m_ordinal_sequence)
            If Not reader.IsDBNull(m_ordinal_seminar_sort) Then .SeminarSortIndex = reader.GetInt16(m_ordinal_seminar_sort)
            If Not reader.IsDBNull(m_ordinal_eventID) Then .EventID = reader.GetInt32(m_ordinal_eventID)
            ' isCancelled, diffDay and is_job_market are read as bit.
            If Not reader.IsDBNull(m_ordinal_isCancelled) Then .IsCancelled = reader.GetBoolean(m_ordinal_isCancelled)
            If Not reader.IsDBNull(m_ordinal_diffDay) Then .IsDifferentDay = reader.GetBoolean(m_ordinal_diffDay)
            ' title, abstract and the presenter columns are the event's own; seminar_title,
            ' seminar_short_title and slug come from its seminar in the same row.
            If Not reader.IsDBNull(m_ordinal_title) Then .Title = reader.GetString(m_ordinal_title)
            If Not reader.IsDBNull(m_ordinal_abstract) Then .Abstract = reader.GetString(m_ordinal_abstract)
            If Not reader.IsDBNull(m_ordinal_presenter) Then .Presenter = reader.GetString(m_ordinal_presenter)
            If Not reader.IsDBNull(m_ordinal_presenter_info) Then .PresenterInfo = reader.GetString(m_ordinal_presenter_info)
            If Not reader.IsDBNull(m_ordinal_presenter_institution) Then .PresenterInstitution = reader.GetString(m_ordinal_presenter_institution)
            If Not reader.IsDBNull(m_ordinal_presenter_dept) Then .PresenterDept = reader.GetString(m_ordinal_presenter_dept)
            If Not reader.IsDBNull(m_ordinal_is_job_market) Then .IsJobMarket = reader.GetBoolean(m_ordinal_is_job_market)
            If Not reader.IsDBNull(m_ordinal_location) Then .Location = reader.GetString(m_ordinal_location)
            If Not reader.IsDBNull(m_ordinal_seminar_title) Then .SeminarTitle = reader.GetString(m_ordinal_seminar_title)
            If Not reader.IsDBNull(m_ordinal_seminar_short_title) Then .SeminarShortTitle = reader.GetString(m_ordinal_seminar_short_title)
            If Not reader.IsDBNull(m_ordinal_slug) Then .SeminarSlug = reader.GetString(m_ordinal_slug)
            If Not reader.IsDBNull(m_ordinal_photo_id) Then .PhotoID = reader.GetInt32(m_ordinal_photo_id)
            ' In [Seminars].[events] the persister stamps tm_add on insert and tm_update on update
            ' with SYSUTCDATETIME(), so these are server UTC times where the view passes them
            ' through.
            If Not reader.IsDBNull(m_ordinal_tm_add) Then .DateCreated = reader.GetDateTime(m_ordinal_tm_add)
            If Not reader.IsDBNull(m_ordinal_tm_update) Then .DateModified = reader.GetDateTime(m_ordinal_tm_update)
        End With

        Return obj
    End Function
End Class
End Namespace
