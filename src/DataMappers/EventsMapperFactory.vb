' Chooses and builds row-to-object mappers for the seminar and department-event types, then turns
' each data reader row into a populated object. EventsMapperFactory.GetMapper returns a fresh
' mapper on every call, picked by the requested type's name, and falls back to GenericMapper for
' anything not listed. Each department-event mapper looks up its column ordinals from the first
' reader it is given and caches them in its own fields, so later rows are read by position. A null
' column leaves the target property at whatever the new object's constructor set.
Imports ITSC.Core.Data.Mappers
Imports GARROLIX.Events.Seminars
Imports GARROLIX.Events.Seminars.DataMappers

Namespace DataMappers

Public Class EventsMapperFactory
	Implements IDataMapperFactory

	''' <summary>
	''' Every call constructs a new mapper, so ordinal caches are not shared between calls; a caller
	''' mapping many rows should keep the returned instance rather than ask again for each row.
	''' </summary>
	Public Function GetMapper(objectType As System.Type) As IDataMapper Implements IDataMapperFactory.GetMapper
		' Each Case compares only Type.Name, the simple name without namespace, so any type whose
		' simple name equals one listed here gets that mapper whatever its namespace.
		Select Case objectType.Name
			Case GetType(SeminarEventDTO).Name : Return New SeminarEventDTOMapper
			Case GetType(SeminarEvent).Name : Return New SeminarEventMapper
			Case GetType(SeminarEventFileDTO).Name : Return New SeminarEventFileDTOMapper
			Case GetType(SeminarEventFileMetadataDTO).Name : Return New SeminarEventFileMetadataDTOMapper
			Case GetType(Seminar).Name : Return New SeminarMapper

				' new events scheduling
			Case GetType(DeptEvent).Name : Return New DeptEventMapper
			Case GetType(DeptEventPersistDTO).Name : Return New DeptEventPersistDTOMapper
			Case GetType(DeptEventCategory).Name : Return New DeptEventCategoryMapper
			Case GetType(DeptEventSubCategory).Name : Return New DeptEventSubCategoryMapper

			' Types without a dedicated mapper get GenericMapper, built with the requested type;
			' how that class maps columns is decided there.
			Case Else : Return New GenericMapper(objectType)
		End Select
	End Function

End Class

Friend Class DeptEventCategoryMapper
	Implements IDataMapper

	''' <summary>
	''' Set only through InitializeMapper, so ordinals are looked up once per mapper instance, on
	''' its first Map call.
	''' </summary>
	Private m_isInitialized As Boolean = False
	Private m_ordinal_category_id As Integer
	Private m_ordinal_descr As Integer
	Private m_ordinal_sort_index As Integer
	Private m_ordinal_is_active As Integer

	Private Sub InitializeMapper(reader As System.Data.IDataReader)
		PopulateOrdinals(reader)
		m_isInitialized = True
	End Sub

	''' <summary>
	''' Public, but calling it directly does not set m_isInitialized, so the next Map call looks the
	''' ordinals up again; GetOrdinal needs every named column to exist in the reader.
	''' </summary>
	Public Sub PopulateOrdinals(reader As System.Data.IDataReader)
		m_ordinal_category_id = reader.GetOrdinal("category_id")
		m_ordinal_descr = reader.GetOrdinal("descr")
		m_ordinal_sort_index = reader.GetOrdinal("sort_index")
		m_ordinal_is_active = reader.GetOrdinal("is_active")
	End Sub

	Public Function Map(reader As System.Data.IDataReader) As Object Implements IDataMapper.Map
		' Ordinals cached from the first reader are reused for every later call, so one instance
		' must only see readers with the same column layout; if a later query put descr at
		' position 2 instead of 1, Map would read the wrong column.
		If Not m_isInitialized Then InitializeMapper(reader)
		Dim obj As New DeptEventCategory
		With obj
			' category_id and sort_index are read with GetInt16, so these columns must come back
			' as 16-bit integers; each null check leaves the property at the DeptEventCategory
			' default.
			If Not reader.IsDBNull(m_ordinal_category_id) Then .CategoryID = reader.GetInt16(m_ordinal_category_id)
			If Not reader.IsDBNull(m_ordinal_descr) Then .Description = reader.GetString(m_ordinal_descr)
			If Not reader.IsDBNull(m_ordinal_sort_index) Then .SortIndex = reader.GetInt16(m_ordinal_sort_index)
			If Not reader.IsDBNull(m_ordinal_is_active) Then .IsActive = reader.GetBoolean(m_ordinal_is_active)
		End With

		Return obj
	End Function
End Class

''' <summary>
''' Fills a DeptEvent from a joined result: beside the event's own columns it reads cate_descr,
''' sub_descr, cate_sort_index, sub_sort_index and photo_id, so the query must supply all eighteen
''' named columns or the first Map call fails.
''' </summary>
Friend Class DeptEventMapper
	Implements IDataMapper

	Private m_isInitialized As Boolean = False
	Private m_ordinal_event_id As Integer
	Private m_ordinal_summary As Integer
	Private m_ordinal_descr_html As Integer
	Private m_ordinal_descr_text As Integer
	Private m_ordinal_sub_category_id As Integer
	Private m_ordinal_dt_start As Integer
	Private m_ordinal_dt_end As Integer
	Private m_ordinal_location As Integer
	Private m_ordinal_rrule As Integer
	Private m_ordinal_uid As Integer
	Private m_ordinal_sequence As Integer
	Private m_ordinal_tm_add As Integer
	Private m_ordinal_tm_update As Integer
	Private m_ordinal_cate_descr As Integer
	Private m_ordinal_sub_descr As Integer
	Private m_ordinal_cate_sort_index As Integer
	Private m_ordinal_sub_sort_index As Integer
	Private m_ordinal_photo_id As Integer


	Private Sub InitializeMapper(reader As System.Data.IDataReader)
		PopulateOrdinals(reader)
		m_isInitialized = True
	End Sub

	Public Sub PopulateOrdinals(reader As System.Data.IDataReader)
		m_ordinal_event_id = reader.GetOrdinal("event_id")
		m_ordinal_summary = reader.GetOrdinal("summary")
		m_ordinal_descr_html = reader.GetOrdinal("descr_html")
		m_ordinal_descr_text = reader.GetOrdinal("descr_text")
		m_ordinal_sub_category_id = reader.GetOrdinal("sub_category_id")
		m_ordinal_dt_start = reader.GetOrdinal("dt_start")
		m_ordinal_dt_end = reader.GetOrdinal("dt_end")
		m_ordinal_location = reader.GetOrdinal("location")
		m_ordinal_rrule = reader.GetOrdinal("rrule")
		m_ordinal_uid = reader.GetOrdinal("uid")
		m_ordinal_sequence = reader.GetOrdinal("sequence")
		m_ordinal_tm_add = reader.GetOrdinal("tm_add")
		m_ordinal_tm_update = reader.GetOrdinal("tm_update")
		m_ordinal_cate_descr = reader.GetOrdinal("cate_descr")
		m_ordinal_sub_descr = reader.GetOrdinal("sub_descr")
		m_ordinal_cate_sort_index = reader.GetOrdinal("cate_sort_index")
		m_ordinal_sub_sort_index = reader.GetOrdinal("sub_sort_index")
		m_ordinal_photo_id = reader.GetOrdinal("photo_id")
	End Sub

	Public Function Map(reader As System.Data.IDataReader) As Object Implements IDataMapper.Map
		' Same once-per-instance ordinal lookup as the category mapper; the first reader fixes the
		' column positions for all later rows.
		If Not m_isInitialized Then InitializeMapper(reader)
		Dim obj As New DeptEvent
		With obj
			If Not reader.IsDBNull(m_ordinal_event_id) Then .EventID = reader.GetInt32(m_ordinal_event_id)
			If Not reader.IsDBNull(m_ordinal_summary) Then .Summary = reader.GetString(m_ordinal_summary)
			If Not reader.IsDBNull(m_ordinal_descr_html) Then .DescriptionHTML = reader.GetString(m_ordinal_descr_html)
			If Not reader.IsDBNull(m_ordinal_descr_text) Then .DescriptionText = reader.GetString(m_ordinal_descr_text)
			' sub_category_id, sequence and both sort indexes are read as Int16, while event_id
			' and photo_id are read as Int32.
			If Not reader.IsDBNull(m_ordinal_sub_category_id) Then .SubCategoryID = reader.GetInt16(m_ordinal_sub_category_id)
			If Not reader.IsDBNull(m_ordinal_dt_start) Then .StartDate = reader.GetDateTime(m_ordinal_dt_start)
			If Not reader.IsDBNull(m_ordinal_dt_end) Then .EndDate = reader.GetDateTime(m_ordinal_dt_end)
			If Not reader.IsDBNull(m_ordinal_location) Then .Location = reader.GetString(m_ordinal_location)
			If Not reader.IsDBNull(m_ordinal_rrule) Then .RecurrenceRule = reader.GetString(m_ordinal_rrule)
			' uid is read with GetGuid, so the column has to arrive as a GUID in the result.
			If Not reader.IsDBNull(m_ordinal_uid) Then .UID = reader.GetGuid(m_ordinal_uid)
			If Not reader.IsDBNull(m_ordinal_sequence) Then .Sequence = reader.GetInt16(m_ordinal_sequence)
			If Not reader.IsDBNull(m_ordinal_tm_add) Then .DateCreated = reader.GetDateTime(m_ordinal_tm_add)
			If Not reader.IsDBNull(m_ordinal_tm_update) Then .DateModified = reader.GetDateTime(m_ordinal_tm_update)
			' Category and SubCategory receive the joined description text; the only category key
			' this mapper sets on the event is SubCategoryID.
			If Not reader.IsDBNull(m_ordinal_cate_descr) Then .Category = reader.GetString(m_ordinal_cate_descr)
			If Not reader.IsDBNull(m_ordinal_sub_descr) Then .SubCategory = reader.GetString(m_ordinal_sub_descr)
			If Not reader.IsDBNull(m_ordinal_cate_sort_index) Then .CategorySortIndex = reader.GetInt16(m_ordinal_cate_sort_index)
			If Not reader.IsDBNull(m_ordinal_sub_sort_index) Then .SubCategorySortIndex = reader.GetInt16(m_ordinal_sub_sort_index)
			' A null photo_id skips this line and leaves PhotoID at its default.
			If Not reader.IsDBNull(m_ordinal_photo_id) Then .PhotoID = reader.GetInt32(m_ordinal_photo_id)
		End With

		Return obj
	End Function
End Class

''' <summary>
''' Fills the flat persistence DTO, whose property names match the column names one to one.
''' </summary>
Friend Class DeptEventPersistDTOMapper
	Implements IDataMapper

	Private m_isInitialized As Boolean = False
	Private m_ordinal_event_id As Integer
	Private m_ordinal_summary As Integer
	Private m_ordinal_descr_html As Integer
	Private m_ordinal_descr_text As Integer
	Private m_ordinal_sub_category_id As Integer
	Private m_ordinal_dt_start As Integer
	Private m_ordinal_dt_end As Integer
	Private m_ordinal_location As Integer
	Private m_ordinal_rrule As Integer
	Private m_ordinal_uid As Integer
	Private m_ordinal_sequence As Integer
	Private m_ordinal_tm_add As Integer
	Private m_ordinal_tm_update As Integer

	Private Sub InitializeMapper(reader As System.Data.IDataReader)
		PopulateOrdinals(reader)
		m_isInitialized = True
	End Sub

	''' <summary>
	''' Every one of the thirteen named columns must be present in the result, or the first Map call
	''' fails at GetOrdinal.
	''' </summary>
	Public Sub PopulateOrdinals(reader As System.Data.IDataReader)
		m_ordinal_event_id = reader.GetOrdinal("event_id")
		m_ordinal_summary = reader.GetOrdinal("summary")
		m_ordinal_descr_html = reader.GetOrdinal("descr_html")
		m_ordinal_descr_text = reader.GetOrdinal("descr_text")
		m_ordinal_sub_category_id = reader.GetOrdinal("sub_category_id")
		m_ordinal_dt_start = reader.GetOrdinal("dt_start")
		m_ordinal_dt_end = reader.GetOrdinal("dt_end")
		m_ordinal_location = reader.GetOrdinal("location")
		m_ordinal_rrule = reader.GetOrdinal("rrule")
		m_ordinal_uid = reader.GetOrdinal("uid")
		m_ordinal_sequence = reader.GetOrdinal("sequence")
		m_ordinal_tm_add = reader.GetOrdinal("tm_add")
		m_ordinal_tm_update = reader.GetOrdinal("tm_update")
	End Sub

	''' <summary>
	''' Null columns keep the DTO constructor's values, so a row with a null dt_end yields dt_end =
	''' Date.MinValue and a null sub_category_id yields -1.
	''' </summary>
	Public Function Map(reader As System.Data.IDataReader) As Object Implements IDataMapper.Map
		If Not m_isInitialized Then InitializeMapper(reader)
		Dim obj As New DeptEventPersistDTO
		With obj
			If Not reader.IsDBNull(m_ordinal_event_id) Then .event_id = reader.GetInt32(m_ordinal_event_id)
			If Not reader.IsDBNull(m_ordinal_summary) Then .summary = reader.GetString(m_ordinal_summary)
			If Not reader.IsDBNull(m_ordinal_descr_html) Then .descr_html = reader.GetString(m_ordinal_descr_html)
			If Not reader.IsDBNull(m_ordinal_descr_text) Then .descr_text = reader.GetString(m_ordinal_descr_text)
			If Not reader.IsDBNull(m_ordinal_sub_category_id) Then .sub_category_id = reader.GetInt16(m_ordinal_sub_category_id)
			If Not reader.IsDBNull(m_ordinal_dt_start) Then .dt_start = reader.GetDateTime(m_ordinal_dt_start)
			If Not reader.IsDBNull(m_ordinal_dt_end) Then .dt_end = reader.GetDateTime(m_ordinal_dt_end)
			If Not reader.IsDBNull(m_ordinal_location) Then .location = reader.GetString(m_ordinal_location)
			If Not reader.IsDBNull(m_ordinal_rrule) Then .rrule = reader.GetString(m_ordinal_rrule)
		End With

		Return obj
	End Function
End Class

''' <summary>
''' Reads subcategory columns under sub_-prefixed names, the same sub_descr and sub_sort_index
''' aliases DeptEventMapper reads, so it expects an aliased or joined result rather than bare descr,
''' sort_index and is_active columns.
''' </summary>
Friend Class DeptEventSubCategoryMapper
	Implements IDataMapper

	Private m_isInitialized As Boolean = False
	Private m_ordinal_sub_category_id As Integer
	Private m_ordinal_descr As Integer
	Private m_ordinal_sort_index As Integer
	Private m_ordinal_is_active As Integer

	Private Sub InitializeMapper(reader As System.Data.IDataReader)
		PopulateOrdinals(reader)
		m_isInitialized = True
	End Sub

	Public Sub PopulateOrdinals(reader As System.Data.IDataReader)
		m_ordinal_sub_category_id = reader.GetOrdinal("sub_category_id")
		m_ordinal_descr = reader.GetOrdinal("sub_descr")
		m_ordinal_sort_index = reader.GetOrdinal("sub_sort_index")
		m_ordinal_is_active = reader.GetOrdinal("sub_is_active")
	End Sub

	''' <summary>
	''' sub_category_id and sub_sort_index are read as Int16 and sub_is_active as Boolean; a null
	''' leaves the DeptEventSubCategory default.
	''' </summary>
	Public Function Map(reader As System.Data.IDataReader) As Object Implements IDataMapper.Map
		If Not m_isInitialized Then InitializeMapper(reader)
		Dim obj As New DeptEventSubCategory
		With obj
			If Not reader.IsDBNull(m_ordinal_sub_category_id) Then .SubCategoryID = reader.GetInt16(m_ordinal_sub_category_id)
			If Not reader.IsDBNull(m_ordinal_descr) Then .Description = reader.GetString(m_ordinal_descr)
			If Not reader.IsDBNull(m_ordinal_sort_index) Then .SortIndex = reader.GetInt16(m_ordinal_sort_index)
			If Not reader.IsDBNull(m_ordinal_is_active) Then .IsActive = reader.GetBoolean(m_ordinal_is_active)
		End With

		Return obj
	End Function
End Class

End Namespace
