Namespace Seminars.DataMappers
''' <summary>
''' Maps a [Seminars].[vw_seminars] row: the seminar with its organizer's fields. Ordinals come from the first reader
''' passed to Map; null columns keep the new object's defaults.
''' </summary>
Friend Class SeminarMapper
    Implements ITSC.Core.Data.Mappers.IDataMapper

    ''' <summary>
    ''' Set once the first reader's ordinals are cached; every later reader must place these 15
    ''' columns in the same positions.
    ''' </summary>
    Private m_isInitialized As Boolean = False
    Private m_ordinal_seminarID As Integer
    Private m_ordinal_title As Integer
    Private m_ordinal_shortTitle As Integer
    Private m_ordinal_slug As Integer
    Private m_ordinal_showOnWeb As Integer
    Private m_ordinal_sortIndex As Integer
    ''' <summary>
    ''' organizer_user_id, first_name, last_name, mail and office_phone feed the five Organizer
    ''' properties.
    ''' </summary>
    Private m_ordinal_organizer_user_id As Integer
    Private m_ordinal_first_name As Integer
    Private m_ordinal_last_name As Integer
    Private m_ordinal_mail As Integer
    Private m_ordinal_office_phone As Integer
    Private m_ordinal_isActive As Integer
    Private m_ordinal_start_time As Integer
    Private m_ordinal_end_time As Integer
    Private m_ordinal_location As Integer

    Private Sub InitializeMapper(ByVal reader As IDataReader)
        PopulateOrdinals(reader)
        m_isInitialized = True
    End Sub

    ''' <summary>
    ''' Each name must exist in the result set, or GetOrdinal throws IndexOutOfRangeException and
    ''' Map retries the lookup on its next call.
    ''' </summary>
    Public Sub PopulateOrdinals(reader As IDataReader)
        m_ordinal_seminarID = reader.GetOrdinal("seminarID")
        m_ordinal_title = reader.GetOrdinal("title")
        m_ordinal_shortTitle = reader.GetOrdinal("shortTitle")
        m_ordinal_slug = reader.GetOrdinal("slug")
        m_ordinal_showOnWeb = reader.GetOrdinal("showOnWeb")
        m_ordinal_sortIndex = reader.GetOrdinal("sortIndex")
        m_ordinal_organizer_user_id = reader.GetOrdinal("organizer_user_id")
        m_ordinal_first_name = reader.GetOrdinal("first_name")
        m_ordinal_last_name = reader.GetOrdinal("last_name")
        m_ordinal_mail = reader.GetOrdinal("mail")
        m_ordinal_office_phone = reader.GetOrdinal("office_phone")
        m_ordinal_isActive = reader.GetOrdinal("isActive")
        m_ordinal_start_time = reader.GetOrdinal("start_time")
        m_ordinal_end_time = reader.GetOrdinal("end_time")
        m_ordinal_location = reader.GetOrdinal("location")
    End Sub

    Public Function Map(ByVal reader As IDataReader) As Object Implements ITSC.Core.Data.Mappers.IDataMapper.Map
        If Not m_isInitialized Then InitializeMapper(reader)

        ' A new Seminar per row, so NULLs never carry values over from earlier rows.
        Dim obj As New Seminar
        With obj
            ' seminarID and sortIndex are read as smallint and organizer_user_id as int; showOnWeb
            ' and isActive are read as bit.
            If Not reader.IsDBNull(m_ordinal_seminarID) Then .SeminarID = reader.GetInt16(m_ordinal_seminarID)
            If Not reader.IsDBNull(m_ordinal_title) Then .Title = reader.GetString(m_ordinal_title)
            If Not reader.IsDBNull(m_ordinal_shortTitle) Then .ShortTitle = reader.GetString(m_ordinal_shortTitle)
            If Not reader.IsDBNull(m_ordinal_slug) Then .Slug = reader.GetString(m_ordinal_slug)
            If Not reader.IsDBNull(m_ordinal_showOnWeb) Then .ShowOnWeb = reader.GetBoolean(m_ordinal_showOnWeb)
            If Not reader.IsDBNull(m_ordinal_sortIndex) Then .SortIndex = reader.GetInt16(m_ordinal_sortIndex)
            If Not reader.IsDBNull(m_ordinal_organizer_user_id) Then .OrganizerUserID = reader.GetInt32(m_ordinal_organizer_user_id)
            If Not reader.IsDBNull(m_ordinal_first_name) Then .OrganizerFirstName = reader.GetString(m_ordinal_first_name)
            If Not reader.IsDBNull(m_ordinal_last_name) Then .OrganizerLastName = reader.GetString(m_ordinal_last_name)
            If Not reader.IsDBNull(m_ordinal_mail) Then .OrganizerMail = reader.GetString(m_ordinal_mail)
            If Not reader.IsDBNull(m_ordinal_office_phone) Then .OrganizerOfficePhone = reader.GetString(m_ordinal_office_phone)
            If Not reader.IsDBNull(m_ordinal_isActive) Then .IsActive = reader.GetBoolean(m_ordinal_isActive)
            ' IDataReader has no TimeSpan getter, so the boxed value is unboxed with CType; a SQL
            ' Server time column holding 14:30 arrives as TimeSpan 14:30:00, while a datetime
            ' column would arrive as a DateTime and throw InvalidCastException.
            If Not reader.IsDBNull(m_ordinal_start_time) Then .DefaultStartTime = CType(reader.GetValue(m_ordinal_start_time), TimeSpan)
            If Not reader.IsDBNull(m_ordinal_end_time) Then .DefaultEndTime = CType(reader.GetValue(m_ordinal_end_time), TimeSpan)
            If Not reader.IsDBNull(m_ordinal_location) Then .DefaultLocation = reader.GetString(m_ordinal_location)
        End With

        Return obj
    End Function
End Class
End Namespace
