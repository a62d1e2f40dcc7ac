' Maps Domain objects to SQL by reflection. Columns picks the properties, Insert and Update build
' each statement from their names, and Command binds each value to the parameter of the same name.
' Read works the other way and fills a new object from the first row by column name. Each call
' opens its own connection from StorageSettings and uses no transaction, so every statement
' commits on its own.
Imports System.Reflection

Namespace DataController
    ''' <summary>
    ''' Writes a Domain object's public properties into the table columns of the same names, and
    ''' reads a row back. The key is the table's identity column: left out of an INSERT, the WHERE
    ''' of an UPDATE. Nothing is written as NULL.
    ''' </summary>
    Friend Module Rows

        ''' <summary>
        ''' Any BrowsableAttribute, True or False, drops a property, and so does a name equal to key
        ''' in a case-sensitive match: key "ID" drops ID but not DocID.
        ''' </summary>
        Private Function Columns(o As Object, key As String) As List(Of PropertyInfo)
            Return o.GetType.GetProperties.Where(Function(p) p.Name <> key AndAlso
                p.GetCustomAttributes(GetType(System.ComponentModel.BrowsableAttribute), True).Length = 0).ToList
        End Function

        Private Function Command(con As SqlConnection, sql As String, o As Object, ps As IEnumerable(Of PropertyInfo)) As SqlCommand
            Dim cmd As New SqlCommand(sql, con)
            For Each p In ps
                cmd.Parameters.AddWithValue("@" & p.Name, If(p.GetValue(o, Nothing), DBNull.Value))
            Next
            Return cmd
        End Function

        Public Sub Insert(table As String, key As String, items As IEnumerable)
            Using con As New SqlConnection(StorageSettings.ConnectionString)
                con.Open()
                ' A failure on one item ends the loop, and the items before it stay inserted.
                For Each o In items
                    ' The column list is worked out per item, so a mixed list still gets each
                    ' type's own columns.
                    Dim ps = Columns(o, key)
                    ' For a Receipt this gives INSERT INTO Receipts ([ReceiptNumber],
                    ' [ReceiptDateTime], [Amount]) VALUES (@ReceiptNumber, @ReceiptDateTime,
                    ' @Amount).
                    Dim sql = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table,
                                            String.Join(", ", ps.Select(Function(p) "[" & p.Name & "]")), String.Join(", ", ps.Select(Function(p) "@" & p.Name)))
                    Command(con, sql, o, ps).ExecuteNonQuery()
                Next
            End Using
        End Sub

        Public Sub Update(table As String, key As String, o As Object)
            Dim ps = Columns(o, key)
            ' Every non-key column is set, so a property left Nothing writes NULL over the stored
            ' value.
            Dim sql = String.Format("UPDATE {0} SET {1} WHERE [{2}] = @{2}", table, String.Join(", ", ps.Select(Function(p) "[" & p.Name & "] = @" & p.Name)), key)
            Using con As New SqlConnection(StorageSettings.ConnectionString)
                con.Open()
                Dim cmd = Command(con, sql, o, ps)
                ' The key is bound separately because Columns left it out; the row count is
                ' ignored, so an update that matches no row raises nothing.
                cmd.Parameters.AddWithValue("@" & key, o.GetType.GetProperty(key).GetValue(o, Nothing))
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The first row of sql (parameters @p0, @p1...) as a new T, or Nothing when there is none.</summary>
        Public Function Read(Of T As New)(sql As String, ParamArray args() As Object) As T
            Using con As New SqlConnection(StorageSettings.ConnectionString)
                con.Open()
                Dim cmd As New SqlCommand(sql, con)
                For i = 0 To args.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                Using r = cmd.ExecuteReader
                    If Not r.Read Then Return Nothing
                    Dim o As New T
                    For i = 0 To r.FieldCount - 1
                        ' Columns are matched to properties without regard to case; unmatched
                        ' columns, read-only properties and NULL values are skipped, and those
                        ' properties keep their defaults.
                        Dim p = GetType(T).GetProperty(r.GetName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                        If p IsNot Nothing AndAlso p.CanWrite AndAlso Not r.IsDBNull(i) Then
                            ' ChangeType targets a Nullable's underlying type, e.g. an int column
                            ' read into an Integer? property is converted to Integer.
                            p.SetValue(o, Convert.ChangeType(r(i), If(Nullable.GetUnderlyingType(p.PropertyType), p.PropertyType)), Nothing)
                        End If
                    Next
                    Return o
                End Using
            End Using
        End Function

    End Module
End Namespace
