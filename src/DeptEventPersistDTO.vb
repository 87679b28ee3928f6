' Carries one department event's stored columns as a serializable data contract, with event_id
' serving as the entity key through UniqueID.
Imports ITSC.Core.DomainModel
Imports ITSC.Core.Data
Imports System.Runtime.Serialization

<DataContract()> _
Public Class DeptEventPersistDTO
	Inherits DomainEntity(Of Integer)
	''' <summary>
	''' These are the values DeptEventPersistDTOMapper leaves behind for null columns.
	''' DataContractSerializer creates instances without running constructors, so after
	''' deserialization a member absent from the payload holds its type default rather than the
	''' value set here.
	''' </summary>
	Public Sub New()
		'Initialize all properties to their default values
		' This guarantees that all reference values are nothing.
		' This will make sure that the values are inserted/updated into the db as nulls

		event_id = NullValues.NullInt32
		summary = ""
		descr_html = ""
		descr_text = ""
		' This value is kept when the mapper finds sub_category_id null; the property is Short,
		' matching the mapper's GetInt16 read.
		sub_category_id = -1
		dt_start = Date.MinValue
		dt_end = Date.MinValue
		location = ""
		rrule = ""
	End Sub

	Private _event_id As Integer
	<DataMember()>
	Public Property event_id() As Integer
		Get
			Return _event_id
		End Get
		Set(ByVal value As Integer)
			_event_id = value
		End Set
	End Property

	Private _summary As String
	<DataMember()>
	Public Property summary() As String
		Get
			Return _summary
		End Get
		Set(ByVal value As String)
			_summary = value
		End Set
	End Property

	Private _descr_html As String
	<DataMember()>
	Public Property descr_html() As String
		Get
			Return _descr_html
		End Get
		Set(ByVal value As String)
			_descr_html = value
		End Set
	End Property

	Private _descr_text As String
	<DataMember()>
	Public Property descr_text() As String
		Get
			Return _descr_text
		End Get
		Set(ByVal value As String)
			_descr_text = value
		End Set
	End Property

	Private _sub_category_id As Short
	<DataMember()>
	Public Property sub_category_id() As Short
		Get
			Return _sub_category_id
		End Get
		Set(ByVal value As Short)
			_sub_category_id = value
		End Set
	End Property

	Private _dt_start As Date
	<DataMember()>
	Public Property dt_start() As Date
		Get
			Return _dt_start
		End Get
		Set(ByVal value As Date)
			_dt_start = value
		End Set
	End Property

	Private _dt_end As Date
	<DataMember()>
	Public Property dt_end() As Date
		Get
			Return _dt_end
		End Get
		Set(ByVal value As Date)
			_dt_end = value
		End Set
	End Property

	Private _location As String
	<DataMember()>
	Public Property location() As String
		Get
			Return _location
		End Get
		Set(ByVal value As String)
			_location = value
		End Set
	End Property

	Private _rrule As String
	<DataMember()>
	Public Property rrule() As String
		Get
			Return _rrule
		End Get
		Set(ByVal value As String)
			_rrule = value
		End Set
	End Property

	''' <summary>
	''' Reads and writes go straight to event_id, so setting either one changes both, and a new
	''' object reports NullValues.NullInt32 here until an ID is assigned.
	''' </summary>
	Public Overrides Property UniqueID() As Integer
		Get
			Return event_id
		End Get
		Set(ByVal value As Integer)
			event_id = value
		End Set
	End Property
End Class
