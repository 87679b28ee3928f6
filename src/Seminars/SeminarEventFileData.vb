Imports System.Runtime.Serialization

Namespace Seminars
''' <summary>
''' Holds only a file's bytes, with their count also exposed as a serialized member.
''' </summary>
<DataContract()>
Public Class SeminarEventFileData

    Private _data As Byte()

    Public Sub New()
        data = Nothing
    End Sub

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
	''' Worked out from data on each read, 0 when data is Nothing; the private setter exists only to
	''' satisfy the serializer.
	''' </summary>
	<DataMember()>
	Public Property file_size As Integer
		Get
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
End Class
End Namespace
