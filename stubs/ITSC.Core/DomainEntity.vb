' Stand-in for the maker's ITSC.Core library (it can't be had here): the domain entity base.
Imports System.Runtime.Serialization

Namespace DomainModel
    ''' <summary>An entity with an id; it is transient until the database gives it one.</summary>
    <DataContract()>
    Public MustInherit Class DomainEntity(Of T)
        Public MustOverride Property UniqueID As T

        ''' <summary>True while UniqueID holds no saved id (-1, NullValues.NullInt32 or nothing).</summary>
        Public Function IsTransient() As Boolean
            Dim id As Object = UniqueID
            Return id Is Nothing OrElse CLng(id) <= 0
        End Function
    End Class
End Namespace
