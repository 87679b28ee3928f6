Imports ITSC.Core.Data
Imports GARROLIX.Events.Seminars

Namespace Persistence
    ''' <summary>
    ''' Writes SeminarEventDTO rows to [Seminars].[events]. Each method builds and runs one command.
    ''' </summary>
    Friend Class SeminarEventDTOPersister
        ''' <summary>
        ''' Every command of this persister is built and run through this one DaoEvents instance,
        ''' created along with the persister.
        ''' </summary>
        Dim dao As DBDao = New Data.DaoEvents


        ''' <summary>
        ''' A transient entity is inserted and the new identity returned. Otherwise the row is
        ''' updated and entity.UniqueID is returned unchanged.
        ''' </summary>
        Public Function Save(ByRef entity As SeminarEventDTO) As Int32
            ' Insert never writes the new identity back into entity despite ByRef, so a caller
            ' that keeps the entity must store the returned value itself.
            If entity.IsTransient() Then
                Return Me.Insert(entity)
            Else
                Me.Update(entity)
                Return entity.UniqueID
            End If
        End Function

        Private Function Insert(ByRef entity As SeminarEventDTO) As Int32
            ' The column list and the VALUES list must stay in the same order; tm_add is stamped
            ' from the server's UTC clock rather than taken from the entity.
            Dim strSQL As String = "INSERT INTO [Seminars].[events] (seminarID, title, presenter, presenter_info, presenter_institution, presenter_dept, startDate, endDate, location, abstract, isCancelled, diffDay, sequence, uid, is_job_market, photo_id, tm_add) VALUES " &
              "(@seminarID, @title, @presenter, @presenter_info, @presenter_institution, @presenter_dept, @startDate, @endDate, @location, @abstract, @isCancelled, @diffDay, @sequence, @uid, @is_job_market, @photo_id, SYSUTCDATETIME());"
            ' Both statements run as one batch, so SCOPE_IDENTITY() returns the identity made by
            ' this INSERT; it comes back as a decimal, e.g. 1057, which CInt turns into the Int32
            ' 1057.
            strSQL &= "SELECT SCOPE_IDENTITY();"

            Dim command As IDbCommand = Me.dao.GetDbCommand(strSQL)
            AddParameters(command, entity)

            Return CInt(Me.dao.ExecuteScalar(command))
        End Function

        Private Sub Update(ByRef entity As SeminarEventDTO)
            ' Update rewrites every column AddParameters supplies, stamps tm_update with the UTC
            ' clock and leaves tm_add as Insert set it.
            Dim strSQL As String = "UPDATE [Seminars].[events] SET " &
                "seminarID=@seminarID, title=@title, presenter=@presenter, presenter_info=@presenter_info, presenter_institution=@presenter_institution, presenter_dept=@presenter_dept, startDate=@startDate, endDate=@endDate, location=@location, abstract=@abstract, isCancelled=@isCancelled, diffDay=@diffDay, sequence=@sequence, uid=@uid, is_job_market=@is_job_market, photo_id=@photo_id, tm_update=SYSUTCDATETIME() " &
                "WHERE eventID=@uniqueID;"

            Dim command As IDbCommand = Me.dao.GetDbCommand(strSQL)
            AddParameters(command, entity)
            command.Parameters.Add(Me.dao.CreateParameter("@uniqueID", entity.eventID))

            ' The affected-row count is ignored, so an eventID with no row updates nothing and
            ' raises no error.
            Me.dao.ExecuteNonQuery(command)
        End Sub

        ''' <summary>
        ''' Insert and Update share these parameters, so a column added here must also be named in
        ''' both SQL strings.
        ''' </summary>
        Private Sub AddParameters(command As IDbCommand, entity As SeminarEventDTO)
            With command.Parameters
                .Add(Me.dao.CreateParameter("@seminarID", entity.seminarID))
                .Add(Me.dao.CreateParameter("@title", entity.title, 255, False))
                .Add(Me.dao.CreateParameter("@presenter", entity.presenter, 255, False))
                .Add(Me.dao.CreateParameter("@presenter_info", entity.presenter_info, 255, False))
                .Add(Me.dao.CreateParameter("@presenter_institution", entity.presenter_institution, 255, False))
                .Add(Me.dao.CreateParameter("@presenter_dept", entity.presenter_dept, 255, False))
                .Add(Me.dao.CreateParameter("@startDate", entity.startDate))
                .Add(Me.dao.CreateParameter("@endDate", entity.endDate))
                .Add(Me.dao.CreateParameter("@location", entity.location, 255, False))
                .Add(Me.dao.CreateParameter("@abstract", entity.abstract, -1, False))
                .Add(Me.dao.CreateParameter("@isCancelled", entity.isCancelled))
                .Add(Me.dao.CreateParameter("@diffDay", entity.diffDay))
                .Add(Me.dao.CreateParameter("@sequence", entity.sequence))
                .Add(Me.dao.CreateParameter("@uid", entity.uid))
                .Add(Me.dao.CreateParameter("@is_job_market", entity.is_job_market))

                ' A typed NULL unless the event has a photo.
                .Add(Me.dao.CreateNullParameter("@photo_id", DbType.Int32))
                ' The value goes onto the parameter already in the collection, found by name, so
                ' its DbType stays Int32; a photo_id of 12 sends 12.
                If entity.photo_id.HasValue Then
                    DirectCast(.Item("@photo_id"), IDbDataParameter).Value = entity.photo_id.Value
                End If
            End With
        End Sub


        ''' <summary>
        ''' Deleting an id with no row is silently a no-op.
        ''' </summary>
        Public Sub Delete(uniqueID As Int32)
            Dim strSQL As String = "DELETE FROM [Seminars].[events] WHERE eventID=@uniqueID;"
            Dim command As IDbCommand = Me.dao.GetDbCommand(strSQL)

            command.Parameters.Add(Me.dao.CreateParameter("@uniqueID", uniqueID))

            ' The affected-row count is discarded, which is why a missing id passes without error.
            Me.dao.ExecuteNonQuery(command)
        End Sub

    End Class
End Namespace
