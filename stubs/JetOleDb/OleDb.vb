' Stand-in for the Access OLE DB provider (System.Data.OleDb with the Jet/ACE engine), which Mono
' doesn't implement and Linux doesn't have: the members the library calls, handing the work on to
' SQLite through Mono.Data.Sqlite. Every command text is read as Jet SQL (see JetSql.vb).
Imports System.Data.Common

Namespace OleDb
    ''' <summary>A connection string "Provider=…;Data Source=&lt;file&gt;" opens the SQLite file at Data Source.</summary>
    Public Class OleDbConnection
        Inherits DbConnection

        Private _connectionString As String = ""
        Friend ReadOnly Sqlite As New SqliteConnection

        Shared Sub New()
            JetSql.RegisterFunctions()
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = If(value, "")
            End Set
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        Public Overrides Sub Open()
            If State = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
            Sqlite.ConnectionString = "Data Source=" & DataFile(_connectionString) & ";FailIfMissing=True"
            Sqlite.Open()
        End Sub

        Public Overrides Sub Close()
            Sqlite.Close()
        End Sub

        ''' <summary>The file named by Data Source in an OLE DB connection string.</summary>
        Friend Shared Function DataFile(connectionString As String) As String
            Dim parts As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Dim file As Object = Nothing
            If Not parts.TryGetValue("Data Source", file) OrElse file.ToString() = "" Then Throw New ArgumentException("The connection string names no Data Source.")
            Return file.ToString()
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Sqlite.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return DataFile(_connectionString)
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Sqlite.ServerVersion
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Transactions always throw NotSupportedException in this stub, while System.Data.OleDb
        ''' supports BeginTransaction on Jet connections.
        ''' </summary>
        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Throw New NotSupportedException()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand With {.Connection = Me}
        End Function
    End Class

    ''' <summary>The values for the positional ? of a command text, in order.</summary>
    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ''' <summary>
        ''' AddWithValue here ignores the parameter name and returns the value itself.
        ''' System.Data.OleDb returns the new OleDbParameter, although it also binds each ? by
        ''' position.
        ''' </summary>
        Public Function AddWithValue(parameterName As String, value As Object) As Object
            Values.Add(value)
            Return value
        End Function
    End Class

    Public Class OleDbCommand
        Inherits DbCommand

        Private _connection As OleDbConnection
        Private ReadOnly _parameters As New OleDbParameterCollection
        Private ReadOnly _unused As New SqliteCommand

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            _connection = connection
        End Sub

        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource

        Public Shadows Property Connection As OleDbConnection
            Get
                Return _connection
            End Get
            Set(value As OleDbConnection)
                _connection = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
            Set(value As DbConnection)
                _connection = DirectCast(value, OleDbConnection)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>
        ''' Parameters added through the base DbCommand.Parameters go into an unrelated
        ''' SqliteCommand and are never bound. Only the shadowing Parameters feeds the ?. In
        ''' System.Data.OleDb, both properties reach the same collection.
        ''' </summary>
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _unused.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction

        ''' <summary>The SQLite command for the Jet command text, its ? bound to the values in order.</summary>
        Private Function SqliteCommand() As SqliteCommand
            If _connection Is Nothing OrElse _connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("The command needs an open connection.")
            Dim cmd As New SqliteCommand(JetSql.Translate(CommandText), _connection.Sqlite)
            For i As Integer = 0 To _parameters.Values.Count - 1
                cmd.Parameters.AddWithValue("@p" & i, JetSql.SqliteValue(_parameters.Values(i)))
            Next
            Return cmd
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = SqliteCommand()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using reader As DbDataReader = ExecuteDbDataReader(CommandBehavior.Default)
                Return If(reader.Read(), reader.GetValue(0), Nothing)
            End Using
        End Function

        ''' <summary>Reads the whole result into a table typed as Jet would type it (see JetSql.Fill).</summary>
        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            ' The behavior argument is ignored, so CommandBehavior.CloseConnection, for example,
            ' leaves the connection open. The whole result is read before the reader is returned,
            ' whereas System.Data.OleDb streams rows from the provider.
            Using cmd As SqliteCommand = SqliteCommand()
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Return JetSql.ReadTable(reader).CreateDataReader()
                End Using
            End Using
        End Function

        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        ''' <summary>
        ''' This returns a SqliteParameter, not an OleDbParameter as System.Data.OleDb would.
        ''' </summary>
        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqliteParameter
        End Function
    End Class

    Public Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Sub New()
        End Sub

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            Me.SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Shadows Property SelectCommand As OleDbCommand
            Get
                Return DirectCast(MyBase.SelectCommand, OleDbCommand)
            End Get
            Set(value As OleDbCommand)
                MyBase.SelectCommand = value
            End Set
        End Property
    End Class
End Namespace
