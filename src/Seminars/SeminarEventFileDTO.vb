Imports System.Runtime.Serialization

Namespace Seminars
''' <summary>
''' Carries a whole file in one serialized object: name, MIME type and bytes. extension and
''' file_size are worked out again on each read rather than stored.
''' </summary>
<DataContract()>
Public Class SeminarEventFileDTO

    Private _filename As String
    Private _mime_type As String
    Private _data As Byte()


    ''' <summary>
    ''' data starts as Nothing, so a new instance reports file_size 0 until bytes are set.
    ''' </summary>
    Public Sub New()
        filename = ""
        mime_type = ""
        data = Nothing
    End Sub

#Region "Metadata Properites"
    <DataMember()>
    Public Property filename As String
        Get
            Return _filename
        End Get
        Set(value As String)
            _filename = value
        End Set
    End Property

    <DataMember()>
    Public Property mime_type As String
        Get
            Return _mime_type
        End Get
        Set(value As String)
            _mime_type = value
        End Set
    End Property
#End Region

#Region "Data Properites"
    <DataMember()>
    Public Property data As Byte()
        Get
            Return _data
        End Get
        Set(value As Byte())
            _data = value
        End Set
    End Property

	''' <summary>
	''' The private setter is there because the DataContract serializers need a setter on every
	''' DataMember property; the computed value is still written out when serializing.
	''' </summary>
	<DataMember()>
	Public Property extension As String
		Get
			' The last dot must lie past index 0. For example, "slides.v2.pdf" has its last dot at
			' 9 and yields ".pdf", dot included, while "notes" and ".hidden" both yield an empty
			' string.
			If filename.LastIndexOf(".") > 0 Then
				Return filename.Substring(filename.LastIndexOf("."), filename.Length - filename.LastIndexOf("."))
			Else
				Return ""
			End If
		End Get
		Private Set(value As String)
			' Derived from filename, so the value that deserialization hands in is dropped.
		End Set
	End Property

	<DataMember()>
	Public Property file_size As Integer
		Get
			' Missing bytes count as size 0, the same as an empty array.
			If data Is Nothing Then
				Return 0
			Else
				Return data.Length
			End If
		End Get
		Private Set(value As Integer)
			' Derived from data, so the value that deserialization hands in is dropped.
		End Set
	End Property
#End Region

End Class
End Namespace
