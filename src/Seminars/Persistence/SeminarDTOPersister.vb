' Writes seminar rows to the [Seminars].[seminars] table through a DBDao. Save chooses between
' insert and update, and Delete removes a row by id. Insert and Update bind the same nine column
' parameters: each builds an IDbCommand from the dao, fills it, and hands it back to the dao to
' run. Start and end times arrive as strings and are turned into TimeSpan values for SQL time
' parameters.
Imports System.Data.SqlClient
Imports ITSC.Core.Data

Namespace Seminars.Persistence
    Friend Class SeminarDTOPersister
        ''' <summary>
        ''' Each persister instance holds its own dao, which builds and runs every command this
        ''' class issues.
        ''' </summary>
        Dim dao As DBDao = New Data.DaoEvents


        ''' <summary>
        ''' Returns a row id in both branches: for a transient entity it is the identity the
        ''' database generates, and otherwise it is the entity's existing UniqueID after the row is
        ''' updated.
        ''' </summary>
        Public Function Save(ByRef entity As SeminarDTO) As Int32
            If entity.IsTransient() Then
                Return Me.Insert(entity)
            Else
                Me.Update(entity)
                Return entity.UniqueID
            End If
        End Function

        Private Function Insert(ByRef entity As SeminarDTO) As Int32
            Dim strSQL As String = "INSERT INTO [Seminars].[seminars] (title, shortTitle, slug, showOnWeb, sortIndex, organizer_user_id, isActive, start_time, end_time) VALUES " &
              "(@title, @shortTitle, @slug, @showOnWeb, @sortIndex, @organizer_user_id, @isActive, @start_time, @end_time);"

            ' Appending SCOPE_IDENTITY in the same batch lets ExecuteScalar return the identity
            ' created by this insert. The value comes back numeric, so CInt narrows it to Int32.
            strSQL &= "SELECT SCOPE_IDENTITY();"

            Dim command As IDbCommand = Me.dao.GetDbCommand(strSQL)
            With command.Parameters
                .Add(Me.dao.CreateParameter("@title", entity.title, 255, False))
                .Add(Me.dao.CreateParameter("@shortTitle", entity.shortTitle, 50, False))
                .Add(Me.dao.CreateParameter("@slug", entity.slug, 20, False))
                .Add(Me.dao.CreateParameter("@showOnWeb", entity.showOnWeb))
                .Add(Me.dao.CreateParameter("@sortIndex", entity.sortIndex))
                .Add(Me.dao.CreateParameter("@organizer_user_id", entity.organizer_user_id))
                .Add(Me.dao.CreateParameter("@isActive", entity.isActive))

                ' The time parameter starts as a typed null, so an empty or missing start_time
                ' stores NULL. Otherwise the string is parsed, so "08:30" becomes 8 hours 30
                ' minutes. Text that TimeSpan.Parse cannot read throws before anything is sent.
                .Add(Me.dao.CreateNullParameter("@start_time", DbType.Time))
                If (Not String.IsNullOrEmpty(entity.start_time)) Then
                    DirectCast(.Item("@start_time"), IDbDataParameter).Value = TimeSpan.Parse(entity.start_time)
                End If

                ' Same null-then-parse rule as start_time.
                .Add(Me.dao.CreateNullParameter("@end_time", DbType.Time))
                If (Not String.IsNullOrEmpty(entity.end_time)) Then
                    DirectCast(.Item("@end_time"), IDbDataParameter).Value = TimeSpan.Parse(entity.end_time)
                End If

            End With

            Return CInt(Me.dao.ExecuteScalar(command))
        End Function

        Private Sub Update(ByRef entity As SeminarDTO)
            Dim strSQL As String = "UPDATE [Seminars].[seminars] SET " &
                "title=@title, shortTitle=@shortTitle, slug=@slug, showOnWeb=@showOnWeb, sortIndex=@sortIndex, organizer_user_id=@organizer_user_id, isActive=@isActive, start_time=@start_time, end_time=@end_time " &
                "WHERE seminarID=@uniqueID;"

            Dim command As IDbCommand = Me.dao.GetDbCommand(strSQL)
            With command.Parameters
                .Add(Me.dao.CreateParameter("@title", entity.title, 255, False))
                .Add(Me.dao.CreateParameter("@shortTitle", entity.shortTitle, 50, False))
                .Add(Me.dao.CreateParameter("@slug", entity.slug, 20, False))
                .Add(Me.dao.CreateParameter("@showOnWeb", entity.showOnWeb))
                .Add(Me.dao.CreateParameter("@sortIndex", entity.sortIndex))
                .Add(Me.dao.CreateParameter("@organizer_user_id", entity.organizer_user_id))
                .Add(Me.dao.CreateParameter("@isActive", entity.isActive))

                .Add(Me.dao.CreateNullParameter("@start_time", DbType.Time))
                If (Not String.IsNullOrEmpty(entity.start_time)) Then
                    DirectCast(.Item("@start_time"), IDbDataParameter).Value = TimeSpan.Parse(entity.start_time)
                End If

                .Add(Me.dao.CreateNullParameter("@end_time", DbType.Time))
                If (Not String.IsNullOrEmpty(entity.end_time)) Then
                    DirectCast(.Item("@end_time"), IDbDataParameter).Value = TimeSpan.Parse(entity.end_time)
                End If

            End With
            ' The key is bound from seminarID, not UniqueID, so that property must identify the
            ' row. If it matches no row, the statement changes nothing.
            command.Parameters.Add(Me.dao.CreateParameter("@uniqueID", entity.seminarID))

            Me.dao.ExecuteNonQuery(command)
        End Sub


        Public Sub Delete(uniqueID As Int32)
            Dim strSQL As String = "DELETE FROM [Seminars].[seminars] WHERE seminarID=@uniqueID;"
            Dim command As IDbCommand = Me.dao.GetDbCommand(strSQL)

            command.Parameters.Add(Me.dao.CreateParameter("@uniqueID", uniqueID))

            Me.dao.ExecuteNonQuery(command)
        End Sub

    End Class
End Namespace
