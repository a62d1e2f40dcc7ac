' Holds the connection string that each Rows call opens. The first read loads the Destination
' entry from the application configuration unless a value was set first, and setting Nothing makes
' the next read load it again.
Namespace DataController
    ''' <summary>Where the stores write: the Destination connection string unless set otherwise.</summary>
    Public Class StorageSettings
        Private Shared _connectionString As String

        Public Shared Property ConnectionString As String
            Get
                If _connectionString Is Nothing Then _connectionString = System.Configuration.ConfigurationManager.ConnectionStrings("Destination").ConnectionString
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = value
            End Set
        End Property
    End Class
End Namespace
