Imports System.Runtime.Serialization

Namespace Seminars
<DataContract()>
Public Class SeminarEventFileInfoDTO

    Private _fileID As Integer
    Private _link_text As String

    Public Sub New()
        Me.fileID = -1
        Me.link_text = ""
    End Sub

#Region "Properties"
    ''' <summary>
    ''' File Identifier
    ''' </summary>
    <DataMember()>
    Public Property fileID As Integer
        Get
            Return _fileID
        End Get
        Set(ByVal value As Integer)
            _fileID = value
        End Set
    End Property

    ''' <summary>
    ''' The text shown to a front-end user, most likely a button
    ''' </summary>
    <DataMember()>
    Public Property link_text As String
        Get
            Return _link_text
        End Get
        Set(ByVal value As String)
            _link_text = value
        End Set
    End Property
#End Region
End Class
End Namespace
