' Stores seminar event files in [Seminars].[files] and keeps their link to an event. A file row is
' first inserted with its name, MIME type and bytes. It is then updated one at a time through the
' metadata overload, or the whole event's set of files is re-synchronised through the list
' overload. Maintenance deletes rows whose eventID is still NULL once DATEDIFF reports at least 5
' days since tm_add, which removes files that were never attached to an event.
Imports System.Data.SqlClient
Imports ITSC.Core.Data

Namespace Seminars.Persistence
    Friend Class SeminarEventFileDTOPersister
        Dim dao As DBDao = New Data.DaoEvents

        ''' <summary>
        ''' Every file DTO is inserted as a new row, and the returned Int32 is the identity value
        ''' the insert created.
        ''' </summary>
        Public Function Save(ByRef entity As SeminarEventFileDTO) As Int32
            Return Me.Insert(entity)
        End Function

        Public Sub Save(ByRef entity As SeminarEventFileMetadataDTO)
            Me.Update(entity)
        End Sub

        Public Sub Save(entity As SeminarEventFileListDTO)

            ' The command text starts empty because the parameter names are generated in the loop
            ' below. The final MERGE text is assigned just before execution.
            Dim cmd As IDbCommand = dao.GetDbCommand("")

            Dim strSQLvalues As String = String.Empty

            ' Builds an inline VALUES source with one row per file. For example, two files give
            ' (@eventID, @fileID0, @link_text0),(@eventID, @fileID1, @link_text1), where each file
            ' gets its own numbered parameters and @eventID is shared.
            If (entity.files.Count > 0) Then
                strSQLvalues = "SELECT * FROM (VALUES"
                Dim strSQLvaluesBit As String = ""
                With cmd.Parameters

                    For i As Integer = 0 To entity.files.Count - 1
                        If strSQLvaluesBit <> "" Then
                            strSQLvaluesBit &= ","
                        End If
                        strSQLvaluesBit &= String.Format("(@eventID, @fileID{0}, @link_text{0})", i)
                        .Add(dao.CreateParameter(String.Format("@fileID{0}", i), entity.files(i).fileID))
                        .Add(dao.CreateParameter(String.Format("@link_text{0}", i), entity.files(i).link_text, 255, False))
                    Next

                    strSQLvaluesBit &= ") AS supl_values(eventID, fileID, link_text)"
                    strSQLvalues &= strSQLvaluesBit
                End With
            Else
                ' An empty source with the same columns keeps the MERGE valid. With no rows to
                ' match, every file currently on this event falls under NOT MATCHED BY SOURCE and
                ' is deleted.
                strSQLvalues = "SELECT eventID, fileID, link_text FROM [Seminars].[files] WHERE 1=0"
            End If

            ' Matched files get this event and their link text, and files of this event that are
            ' absent from the list are deleted. A fileID not present in the table is ignored,
            ' because there is no NOT MATCHED BY TARGET branch.
            Dim strSQL As String = "MERGE [Seminars].[files] AS TARGET 
                USING (" & strSQLvalues & ") AS SOURCE 
                ON TARGET.fileID=SOURCE.fileID
                WHEN MATCHED THEN
                UPDATE SET eventID=SOURCE.eventID, link_text=SOURCE.link_text
                WHEN NOT MATCHED BY SOURCE AND TARGET.eventID=@eventID THEN
                DELETE;"

            cmd.Parameters.Add(dao.CreateParameter("@eventID", entity.eventID))

            cmd.CommandText = strSQL
            dao.ExecuteScalar(cmd)

        End Sub

        Private Function Insert(ByRef entity As SeminarEventFileDTO) As Int32
            Dim columns As String = "filename, mime_type, data, tm_add"
            Dim values As String = "@filename, @mime_type, @data, SYSUTCDATETIME()"

            Dim strSQL As String = "INSERT INTO [Seminars].[files] (" & columns & ") VALUES (" & values & ");"
            strSQL &= "SELECT SCOPE_IDENTITY();"

            Dim command As IDbCommand = Me.dao.GetDbCommand(strSQL)
            With command.Parameters
                .Add(Me.dao.CreateParameter("@filename", entity.filename, 255, False))
                .Add(Me.dao.CreateParameter("@mime_type", entity.mime_type, 100, False))
                .Add(Me.dao.CreateParameter("@data", entity.data))
            End With

            Return CInt(Me.dao.ExecuteScalar(command))
        End Function

        Private Sub Update(ByRef entity As SeminarEventFileMetadataDTO)
            Dim strSQL As String = "UPDATE [Seminars].[files] SET " &
                "link_text=@link_text, eventID=@eventID " &
                "WHERE fileID=@uniqueID;"

            Dim command As IDbCommand = Me.dao.GetDbCommand(strSQL)
            With command.Parameters
                .Add(Me.dao.CreateParameter("@link_text", entity.link_text, 255, False))
                .Add(Me.dao.CreateParameter("@eventID", entity.eventID))
            End With
            command.Parameters.Add(Me.dao.CreateParameter("@uniqueID", entity.fileID))

            Me.dao.ExecuteNonQuery(command)
        End Sub


        Public Sub Delete(uniqueID As Int32)
            Dim strSQL As String = "DELETE FROM [Seminars].[files] WHERE fileID=@uniqueID;"
            Dim command As IDbCommand = Me.dao.GetDbCommand(strSQL)

            command.Parameters.Add(Me.dao.CreateParameter("@uniqueID", uniqueID))

            Me.dao.ExecuteNonQuery(command)
        End Sub

        Public Sub Maintenance()
            Dim strSQL As String = "DELETE [files] FROM [Seminars].[files] AS [files] WHERE DATEDIFF(d, tm_add, SYSUTCDATETIME()) >= 5 AND eventID IS NULL;"
            Dim cmd As IDbCommand = Me.dao.GetDbCommand(strSQL)
            Me.dao.ExecuteNonQuery(cmd)
        End Sub
    End Class
End Namespace
