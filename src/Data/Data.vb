#Region " Using "

Imports System.Data.SqlClient
Imports System.Configuration
Imports ITSC.Core.Data


#End Region

Namespace Data

    Public MustInherit Class DB
        ''' <summary>
        ''' Reads the "events" entry from the application config. Constructing any DaoEvents throws
        ''' when that entry is missing, and so does constructing any service below that holds one as
        ''' a field.
        ''' </summary>
        Public Shared Function EventsConnectionString() As String
            Dim connSettings As ConnectionStringSettings _
                = ConfigurationManager.ConnectionStrings("events")
            If connSettings Is Nothing Then
                Throw New Exception("Connection string ""events"" must be defined in the config file")
            End If
            Return connSettings.ConnectionString
        End Function


    End Class

    Public Class DaoEvents
        Inherits SqlDao

        Public Sub New()
            ' Each instance gets its own new SqlConnection.
            MyBase.New(New SqlClient.SqlConnection(DB.EventsConnectionString()))
        End Sub


    End Class
End Namespace
