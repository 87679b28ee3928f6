' Stand-in for the maker's ITSC.Core library (it can't be had here): data access helpers.
Imports ITSC.Core.Data.Mappers

Namespace Data
    Public NotInheritable Class NullValues
        Public Const NullInt32 As Integer = Integer.MinValue
    End Class

    ''' <summary>
    ''' Builds commands and parameters on one connection and runs them; each call opens the
    ''' connection when it is closed and closes it after.
    ''' </summary>
    Public MustInherit Class DBDao
        Private ReadOnly m_connection As IDbConnection

        Protected Sub New(connection As IDbConnection)
            m_connection = connection
        End Sub

        Public Function GetDbCommand(sql As String) As IDbCommand
            Dim command As IDbCommand = m_connection.CreateCommand()
            command.CommandText = sql
            Return command
        End Function

        Public Function CreateParameter(name As String, value As Object) As IDbDataParameter
            Dim param As IDbDataParameter = m_connection.CreateCommand().CreateParameter()
            param.ParameterName = name
            param.Value = If(value, DBNull.Value)
            Return param
        End Function

        Public Function CreateParameter(name As String, value As String, size As Integer, fixedLength As Boolean) As IDbDataParameter
            Dim param As IDbDataParameter = CreateParameter(name, value, If(fixedLength, DbType.StringFixedLength, DbType.String))
            param.Size = size
            Return param
        End Function

        Public Overridable Function CreateParameter(name As String, value As Object, type As DbType) As IDbDataParameter
            Dim param As IDbDataParameter = CreateParameter(name, value)
            param.DbType = type
            Return param
        End Function

        Public Function CreateNullParameter(name As String, type As DbType) As IDbDataParameter
            Return CreateParameter(name, Nothing, type)
        End Function

        Public Function ExecuteScalar(command As IDbCommand) As Object
            Return Run(command, Function() command.ExecuteScalar())
        End Function

        Public Function ExecuteNonQuery(command As IDbCommand) As Integer
            Return Run(command, Function() command.ExecuteNonQuery())
        End Function

        ''' <summary>The first row mapped, or Nothing when there is none.</summary>
        Public Function GetSingle(Of T)(command As IDbCommand, factory As IDataMapperFactory) As T
            Dim list As IList(Of T) = GetList(Of T)(command, factory)
            Return If(list.Count > 0, list(0), Nothing)
        End Function

        Public Function GetList(Of T)(command As IDbCommand, factory As IDataMapperFactory) As IList(Of T)
            Return Run(command,
                Function()
                    Dim mapper As IDataMapper = factory.GetMapper(GetType(T))
                    Dim results As New List(Of T)
                    Using reader As IDataReader = command.ExecuteReader()
                        While reader.Read()
                            results.Add(CType(mapper.Map(reader), T))
                        End While
                    End Using
                    Return results
                End Function)
        End Function

        Private Function Run(Of TResult)(command As IDbCommand, work As Func(Of TResult)) As TResult
            Dim opened As Boolean = command.Connection.State = ConnectionState.Closed
            If opened Then command.Connection.Open()
            Try
                Return work()
            Finally
                If opened Then command.Connection.Close()
            End Try
        End Function
    End Class

    Public Class SqlDao
        Inherits DBDao

        Public Sub New(connection As IDbConnection)
            MyBase.New(connection)
        End Sub

        ''' <summary>SqlParameter takes DbType.Time for datetime; SQL Server's time type is meant.</summary>
        Public Overrides Function CreateParameter(name As String, value As Object, type As DbType) As IDbDataParameter
            Dim param As IDbDataParameter = MyBase.CreateParameter(name, value, type)
            If type = DbType.Time Then DirectCast(param, SqlClient.SqlParameter).SqlDbType = SqlDbType.Time
            Return param
        End Function
    End Class
End Namespace
