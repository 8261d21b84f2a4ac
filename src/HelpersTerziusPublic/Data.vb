Namespace HelpersTerziusPublic
Public Class Data

    Public Shared Function GenericToXML(obj As Object, rootName As String) As System.Xml.XmlDocument
        Dim serializer As New System.Xml.Serialization.XmlSerializer(obj.GetType(), New System.Xml.Serialization.XmlRootAttribute(rootName))
        Dim ms As New IO.MemoryStream
        serializer.Serialize(ms, obj)
        ms.Position = 0
        Dim doc As New System.Xml.XmlDocument
        doc.Load(ms)
        Return doc
    End Function

    ''' <summary>
    ''' Reads <paramref name="xml"/> into a new T; on failure <paramref name="e"/> holds the error and
    ''' Nothing is returned.
    ''' </summary>
    Public Shared Function XMLtoGeneric(Of T)(xml As String, rootName As String, ByRef e As Exception) As T
        Try
            Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(T), New System.Xml.Serialization.XmlRootAttribute(rootName))
            Return serializer.Deserialize(New IO.StringReader(xml))
        Catch ex As Exception
            e = ex
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A new T whose public properties are set from the columns of the same name (case-insensitive);
    ''' DBNull keeps the default. Nothing for a Nothing row.
    ''' </summary>
    Public Shared Function DataRowToGeneric(Of T As New)(row As DataRow) As T
        If row Is Nothing Then Return Nothing
        Dim obj As New T
        For Each column As DataColumn In row.Table.Columns
            Dim p = GetType(T).GetProperty(column.ColumnName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
            If p Is Nothing OrElse row.IsNull(column) Then Continue For
            Dim value = row(column)
            If p.PropertyType.IsEnum Then
                value = [Enum].ToObject(p.PropertyType, Convert.ToInt32(value))
            Else
                value = Convert.ChangeType(value, p.PropertyType)
            End If
            p.SetValue(obj, value)
        Next
        Return obj
    End Function

    Public Shared Function DataTableToList(Of T As New)(table As DataTable) As List(Of T)
        Return table.Rows.Cast(Of DataRow).Select(Function(r) DataRowToGeneric(Of T)(r)).ToList()
    End Function
End Class
End Namespace
