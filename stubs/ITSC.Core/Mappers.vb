' Stand-in for the maker's ITSC.Core library (it can't be had here): row mappers.
Imports System.Reflection

Namespace Data.Mappers
    Public Interface IDataMapper
        Function Map(reader As IDataReader) As Object
    End Interface

    Public Interface IDataMapperFactory
        Function GetMapper(objectType As Type) As IDataMapper
    End Interface

    ''' <summary>
    ''' Sets each public writable property whose name matches a column, ignoring case. NULL columns
    ''' keep the object's defaults; a value of another type is turned into the property's type.
    ''' </summary>
    Public Class GenericMapper
        Implements IDataMapper

        Private ReadOnly m_type As Type

        Public Sub New(objectType As Type)
            m_type = objectType
        End Sub

        Public Function Map(reader As IDataReader) As Object Implements IDataMapper.Map
            Dim obj As Object = Activator.CreateInstance(m_type)
            For i As Integer = 0 To reader.FieldCount - 1
                Dim prop As PropertyInfo = m_type.GetProperty(reader.GetName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If prop Is Nothing OrElse prop.GetSetMethod() Is Nothing OrElse reader.IsDBNull(i) Then Continue For
                Dim value As Object = reader.GetValue(i)
                Dim target As Type = If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
                If target Is GetType(String) Then
                    value = value.ToString()
                ElseIf Not target.IsInstanceOfType(value) Then
                    value = Convert.ChangeType(value, target)
                End If
                prop.SetValue(obj, value, Nothing)
            Next
            Return obj
        End Function
    End Class
End Namespace
