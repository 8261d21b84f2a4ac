Imports MySqlConnector

Namespace HelpersTerziusPublic
''' <summary>
''' Table access on the first of <see cref="Connections"/>, which the caller sets (from
''' AutoprovLibs.v2.Config.GenericConverters.ConvertDbConnections).
''' </summary>
Public Class SQL2

    Public Enum dbTypes
        MySQL
    End Enum

    Public Class DB_Connection
        Public Property Index As Integer
        Public Property ID As String
        Public Property Type As dbTypes
        Public Property ConnectionString As String

        Public Sub New(index As Integer, id As String, type As dbTypes, connectionString As String)
            Me.Index = index
            Me.ID = id
            Me.Type = type
            Me.ConnectionString = connectionString
        End Sub
    End Class

    Public Class FieldValue
        Public Property Name As String
        Public Property Value As Object

        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Shared Connections As New List(Of DB_Connection)

    ''' <summary>
    ''' Runs <paramref name="sql"/> with each of <paramref name="values"/> as the parameter @Name.
    ''' A query fills the returned table; any other statement returns Nothing.
    ''' </summary>
    Private Shared Function Execute(sql As String, values As IEnumerable(Of FieldValue), isQuery As Boolean, Optional ByRef affectedRows As Integer = 0) As DataTable
        Using cn As New MySqlConnection(Connections(0).ConnectionString), cmd As New MySqlCommand(sql, cn)
            For Each v In If(values, New List(Of FieldValue))
                cmd.Parameters.AddWithValue("@" & v.Name, v.Value)
            Next
            cn.Open()
            If Not isQuery Then
                affectedRows = cmd.ExecuteNonQuery()
                Return Nothing
            End If
            Dim table As New DataTable
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    Public Shared Function SELECT_FROM_TABLE(table As String, where As String, orderBy As String, Optional values As List(Of FieldValue) = Nothing) As DataTable
        Dim sql = $"SELECT * FROM `{table}`"
        If where > "" Then sql &= $" WHERE {where}"
        If orderBy > "" Then sql &= $" ORDER BY {orderBy}"
        Return Execute(sql, values, True)
    End Function

    ''' <summary>
    ''' The first row matching <paramref name="where"/>, or Nothing; <paramref name="limitToOne"/>
    ''' asks the server for that row alone.
    ''' </summary>
    Public Shared Function SELECT_ROW_FROM_TABLE(table As String, where As String, limitToOne As Boolean) As DataRow
        Dim dTable = SELECT_FROM_TABLE(table, where & If(limitToOne, " LIMIT 1", ""), "")
        Return If(dTable.Rows.Count > 0, dTable.Rows(0), Nothing)
    End Function

    Public Shared Function SELECT_ROW_FROM_TABLE(table As String, keyValue As Object, keyField As String, orderBy As String) As DataRow
        Dim dTable = SELECT_FROM_TABLE(table, $"`{keyField}`=@{keyField}", orderBy, New List(Of FieldValue) From {New FieldValue(keyField, keyValue)})
        Return If(dTable.Rows.Count > 0, dTable.Rows(0), Nothing)
    End Function

    Public Shared Function SELECT_SCALAR_FROM_TABLE(table As String, column As String, where As String, type As Type) As Object
        Dim dTable = SELECT_FROM_TABLE(table, where, "")
        If dTable.Rows.Count = 0 OrElse dTable.Rows(0).IsNull(column) Then Return Nothing
        Return Convert.ChangeType(dTable.Rows(0)(column), type)
    End Function

    ''' <summary>
    ''' Updates the row whose <paramref name="keyField"/> holds <paramref name="keyValue"/>; where
    ''' none does, inserts it with that key, unless <paramref name="updateOnly"/>.
    ''' </summary>
    Public Shared Function SaveRow(table As String, values As List(Of FieldValue), keyField As String, keyValue As Object, updateOnly As Boolean) As Boolean
        Dim written As Integer = 0
        Dim keyed As New List(Of FieldValue)(values)
        keyed.Add(New FieldValue(keyField, keyValue))
        Execute($"UPDATE `{table}` SET {Assignments(values)} WHERE `{keyField}`=@{keyField}", keyed, False, written)
        If written = 0 AndAlso Not updateOnly Then Execute(InsertSql(table, keyed), keyed, False, written)
        Return written > 0
    End Function

    ''' <summary>
    ''' Each row is updated by its <paramref name="keyField"/> where it holds a key that matches, else
    ''' inserted with a new key of <paramref name="keyType"/> (a new GUID for String; other types are
    ''' left to the database). <paramref name="updatedRows"/> counts the rows written.
    ''' </summary>
    Public Shared Sub UpdateMultiRows(table As String, rows As List(Of List(Of FieldValue)), keyField As String, keyType As Type, ByRef updatedRows As Integer)
        For Each row In rows
            Dim key = row.Find(Function(v) String.Equals(v.Name, keyField, StringComparison.OrdinalIgnoreCase))
            Dim others = row.Where(Function(v) v IsNot key).ToList()
            Dim written As Integer = 0
            If key IsNot Nothing Then Execute($"UPDATE `{table}` SET {Assignments(others)} WHERE `{keyField}`=@{key.Name}", row, False, written)
            If written = 0 Then
                If keyType Is GetType(String) Then others.Add(New FieldValue(keyField, Common.NewGUID(32)))
                Execute(InsertSql(table, others), others, False, written)
            End If
            updatedRows += written
        Next
    End Sub

    Private Shared Function Assignments(values As List(Of FieldValue)) As String
        Return String.Join(", ", values.Select(Function(v) $"`{v.Name}`=@{v.Name}"))
    End Function

    Private Shared Function InsertSql(table As String, values As List(Of FieldValue)) As String
        Return $"INSERT INTO `{table}` ({String.Join(", ", values.Select(Function(v) $"`{v.Name}`"))}) VALUES ({String.Join(", ", values.Select(Function(v) "@" & v.Name))})"
    End Function
End Class
End Namespace
