' Stand-in for System.Data.OleDb (Mono's classes throw NotImplementedException), compiled in only when
' not building on Windows. It stands in for the OLE DB provider for SQL Server and hands the work to
' System.Data.SqlClient: the connection string without its Provider part, ? placeholders bound by position.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly ConnectionString As String
        Friend ReadOnly Sql As SqlClient.SqlConnection
        ' The reader last opened on Sql; while it is open, a command gets a connection of its own.
        Friend Reader As SqlClient.SqlDataReader

        Public Sub New(connectionString As String)
            Dim b As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            ' The real OleDbConnection needs this Provider keyword to choose its provider. Here it
            ' is removed, and what remains must be a connection string SqlConnection accepts.
            b.Remove("Provider")
            Me.ConnectionString = b.ConnectionString
            Sql = New SqlClient.SqlConnection(Me.ConnectionString)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Sql.State
            End Get
        End Property

        Public Sub Open()
            Sql.Open()
        End Sub

        Public Sub Close()
            Sql.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Sql.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        ' Only holds the parameters; their names are ignored, as the ? placeholders take them by position.
        Private ReadOnly Holder As New SqlClient.SqlCommand

        ''' <summary>
        ''' The real OleDbCommand exposes an OleDbParameterCollection; this one hands back the
        ''' SqlClient collection. Run copies only each parameter's Value, so a type, size or
        ''' direction set on it is never sent.
        ''' </summary>
        Public ReadOnly Property Parameters As SqlClient.SqlParameterCollection
            Get
                Return Holder.Parameters
            End Get
        End Property

        ' Runs f on a SqlCommand whose ? placeholders (outside quotes) read @p0, @p1, ...; while a reader
        ' is open on the connection, on a connection of its own, closed afterwards unless keepOpen.
        Friend Function Run(Of T)(f As Func(Of SqlClient.SqlCommand, T), Optional keepOpen As Boolean = False) As T
            Dim sb As New Text.StringBuilder, n As Integer, quoted As Boolean
            For Each ch As Char In CommandText
                If ch = "'"c Then quoted = Not quoted
                If ch = "?"c AndAlso Not quoted Then sb.Append("@p" & n) : n += 1 Else sb.Append(ch)
            Next
            Dim cmd As New SqlClient.SqlCommand(sb.ToString, Connection.Sql)
            For i = 0 To Holder.Parameters.Count - 1
                cmd.Parameters.AddWithValue("@p" & i, Holder.Parameters(i).Value)
            Next
            If Connection.Reader Is Nothing OrElse Connection.Reader.IsClosed Then Return f(cmd)
            cmd.Connection = New SqlClient.SqlConnection(Connection.ConnectionString)
            cmd.Connection.Open()
            Try
                Return f(cmd)
            Finally
                If Not keepOpen Then cmd.Connection.Dispose()
            End Try
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Run(Function(cmd)
                                               If cmd.Connection IsNot Connection.Sql Then Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
                                               Connection.Reader = cmd.ExecuteReader()
                                               Return Connection.Reader
                                           End Function, True))
        End Function

        Public Function ExecuteScalar() As Object
            Return Run(Function(cmd) cmd.ExecuteScalar())
        End Function

        ' Nothing is held between runs, so the command stays usable after Dispose.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Sub New()
        End Sub

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        ''' <summary>
        ''' With no SelectCommand this fails with NullReferenceException, where the real adapter
        ''' throws InvalidOperationException. Fill(DataTable) is the only Fill overload here.
        ''' </summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Return SelectCommand.Run(Function(cmd) New SqlClient.SqlDataAdapter(cmd).Fill(dataTable))
        End Function
    End Class

    Public Class OleDbDataReader
        Implements IDataReader
        Private ReadOnly R As SqlClient.SqlDataReader

        Friend Sub New(reader As SqlClient.SqlDataReader)
            R = reader
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object Implements IDataRecord.Item
            Get
                Return R(name)
            End Get
        End Property

        Default Public ReadOnly Property Item(i As Integer) As Object Implements IDataRecord.Item
            Get
                Return R(i)
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IDataRecord.FieldCount
            Get
                Return R.FieldCount
            End Get
        End Property

        Public ReadOnly Property Depth As Integer Implements IDataReader.Depth
            Get
                Return R.Depth
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements IDataReader.IsClosed
            Get
                Return R.IsClosed
            End Get
        End Property

        Public ReadOnly Property RecordsAffected As Integer Implements IDataReader.RecordsAffected
            Get
                Return R.RecordsAffected
            End Get
        End Property

        Public Function Read() As Boolean Implements IDataReader.Read
            Return R.Read()
        End Function
        Public Sub Close() Implements IDataReader.Close
            R.Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            R.Dispose()
        End Sub
        Public Function NextResult() As Boolean Implements IDataReader.NextResult
            Return R.NextResult()
        End Function
        Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
            Return R.GetSchemaTable()
        End Function
        Public Function GetName(i As Integer) As String Implements IDataRecord.GetName
            Return R.GetName(i)
        End Function
        Public Function GetOrdinal(name As String) As Integer Implements IDataRecord.GetOrdinal
            Return R.GetOrdinal(name)
        End Function
        Public Function GetDataTypeName(i As Integer) As String Implements IDataRecord.GetDataTypeName
            Return R.GetDataTypeName(i)
        End Function
        Public Function GetFieldType(i As Integer) As Type Implements IDataRecord.GetFieldType
            Return R.GetFieldType(i)
        End Function
        Public Function GetValue(i As Integer) As Object Implements IDataRecord.GetValue
            Return R.GetValue(i)
        End Function
        Public Function GetValues(values As Object()) As Integer Implements IDataRecord.GetValues
            Return R.GetValues(values)
        End Function
        Public Function IsDBNull(i As Integer) As Boolean Implements IDataRecord.IsDBNull
            Return R.IsDBNull(i)
        End Function
        Public Function GetBoolean(i As Integer) As Boolean Implements IDataRecord.GetBoolean
            Return R.GetBoolean(i)
        End Function
        Public Function GetByte(i As Integer) As Byte Implements IDataRecord.GetByte
            Return R.GetByte(i)
        End Function
        Public Function GetBytes(i As Integer, offset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long Implements IDataRecord.GetBytes
            Return R.GetBytes(i, offset, buffer, bufferOffset, length)
        End Function
        Public Function GetChar(i As Integer) As Char Implements IDataRecord.GetChar
            Return R.GetChar(i)
        End Function
        Public Function GetChars(i As Integer, offset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long Implements IDataRecord.GetChars
            Return R.GetChars(i, offset, buffer, bufferOffset, length)
        End Function
        Public Function GetGuid(i As Integer) As Guid Implements IDataRecord.GetGuid
            Return R.GetGuid(i)
        End Function
        Public Function GetInt16(i As Integer) As Short Implements IDataRecord.GetInt16
            Return R.GetInt16(i)
        End Function
        Public Function GetInt32(i As Integer) As Integer Implements IDataRecord.GetInt32
            Return R.GetInt32(i)
        End Function
        Public Function GetInt64(i As Integer) As Long Implements IDataRecord.GetInt64
            Return R.GetInt64(i)
        End Function
        Public Function GetFloat(i As Integer) As Single Implements IDataRecord.GetFloat
            Return R.GetFloat(i)
        End Function
        Public Function GetDouble(i As Integer) As Double Implements IDataRecord.GetDouble
            Return R.GetDouble(i)
        End Function
        Public Function GetString(i As Integer) As String Implements IDataRecord.GetString
            Return R.GetString(i)
        End Function
        Public Function GetDecimal(i As Integer) As Decimal Implements IDataRecord.GetDecimal
            Return R.GetDecimal(i)
        End Function
        Public Function GetDateTime(i As Integer) As Date Implements IDataRecord.GetDateTime
            Return R.GetDateTime(i)
        End Function
        Public Function GetData(i As Integer) As IDataReader Implements IDataRecord.GetData
            Return R.GetData(i)
        End Function
    End Class

End Namespace
