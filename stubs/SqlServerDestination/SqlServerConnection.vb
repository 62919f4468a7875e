' Stand-in for a SQL Server connection, the destination of RenleTro.Data.Misc.CopyTable.
' SQL Server can't be had here: this IDbConnection keeps the data in SQLite (Mono.Data.Sqlite).
' It takes SQL Server's "set identity_insert <table> on" (SQLite keeps given values of an
' INTEGER PRIMARY KEY anyway), and refuses it, as SQL Server does, for a table with no such identity
' column; like SqlClient, it takes parameter names given without "@".
' Every other statement is handed to SQLite as it is.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Every connection member passes straight to one SqliteConnection. CreateCommand wraps each new
''' SQLite command, so the wrapped Execute methods run either the identity check or a prefixed copy
''' of the statement, and the caller's own command keeps its text and parameters.
''' </summary>
Public Class SqlServerConnection
    Implements IDbConnection

    Private ReadOnly mConnection As SqliteConnection

    Public Sub New(ByVal DatabaseFile As String)
        mConnection = New SqliteConnection("Data Source=" & DatabaseFile)
    End Sub

    Public Property ConnectionString As String Implements IDbConnection.ConnectionString
        Get
            Return mConnection.ConnectionString
        End Get
        Set(ByVal Value As String)
            mConnection.ConnectionString = Value
        End Set
    End Property

    Public ReadOnly Property ConnectionTimeout As Integer Implements IDbConnection.ConnectionTimeout
        Get
            Return mConnection.ConnectionTimeout
        End Get
    End Property

    Public ReadOnly Property Database As String Implements IDbConnection.Database
        Get
            Return mConnection.Database
        End Get
    End Property

    Public ReadOnly Property State As ConnectionState Implements IDbConnection.State
        Get
            Return mConnection.State
        End Get
    End Property

    Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
        Return mConnection.BeginTransaction()
    End Function

    Public Function BeginTransaction(ByVal il As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
        Return mConnection.BeginTransaction(il)
    End Function

    Public Sub ChangeDatabase(ByVal databaseName As String) Implements IDbConnection.ChangeDatabase
        mConnection.ChangeDatabase(databaseName)
    End Sub

    Public Sub Open() Implements IDbConnection.Open
        mConnection.Open()
    End Sub

    Public Sub Close() Implements IDbConnection.Close
        mConnection.Close()
    End Sub

    Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
        Return New SqlServerCommand(mConnection.CreateCommand())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mConnection.Dispose()
    End Sub

    Private Class SqlServerCommand
        Implements IDbCommand

        Private Shared ReadOnly IdentityInsert As New Regex("^\s*set\s+identity_insert\s+(\S+)\s+(on|off)\s*$", RegexOptions.IgnoreCase)
        Private ReadOnly mCommand As SqliteCommand

        Public Sub New(ByVal Command As SqliteCommand)
            mCommand = Command
        End Sub

        Public Property CommandText As String Implements IDbCommand.CommandText
            Get
                Return mCommand.CommandText
            End Get
            Set(ByVal Value As String)
                mCommand.CommandText = Value
            End Set
        End Property

        Public Property CommandTimeout As Integer Implements IDbCommand.CommandTimeout
            Get
                Return mCommand.CommandTimeout
            End Get
            Set(ByVal Value As Integer)
                mCommand.CommandTimeout = Value
            End Set
        End Property

        Public Property CommandType As CommandType Implements IDbCommand.CommandType
            Get
                Return mCommand.CommandType
            End Get
            Set(ByVal Value As CommandType)
                mCommand.CommandType = Value
            End Set
        End Property

        'The command always stays on the SQLite connection it was made on
        Public Property Connection As IDbConnection Implements IDbCommand.Connection
            Get
                Return mCommand.Connection
            End Get
            Set(ByVal Value As IDbConnection)
            End Set
        End Property

        Public ReadOnly Property Parameters As IDataParameterCollection Implements IDbCommand.Parameters
            Get
                Return mCommand.Parameters
            End Get
        End Property

        Public Property Transaction As IDbTransaction Implements IDbCommand.Transaction
            Get
                Return mCommand.Transaction
            End Get
            Set(ByVal Value As IDbTransaction)
                mCommand.Transaction = CType(Value, SqliteTransaction)
            End Set
        End Property

        Public Property UpdatedRowSource As UpdateRowSource Implements IDbCommand.UpdatedRowSource
            Get
                Return mCommand.UpdatedRowSource
            End Get
            Set(ByVal Value As UpdateRowSource)
                mCommand.UpdatedRowSource = Value
            End Set
        End Property

        Public Function CreateParameter() As IDbDataParameter Implements IDbCommand.CreateParameter
            Return mCommand.CreateParameter()
        End Function

        Public Function ExecuteNonQuery() As Integer Implements IDbCommand.ExecuteNonQuery
            Dim Identity As Match = IdentityInsert.Match(mCommand.CommandText)
            If Identity.Success Then
                Dim Columns As SqliteCommand = mCommand.Connection.CreateCommand()
                Columns.CommandText = "select count(*) from pragma_table_info(@table) where pk = 1 and upper(type) = 'INTEGER'"
                Columns.Parameters.AddWithValue("@table", Identity.Groups(1).Value)
                If CLng(Columns.ExecuteScalar()) = 0 Then Throw New InvalidOperationException("Table '" & Identity.Groups(1).Value & "' does not have the identity property.")
                ' SqlClient's ExecuteNonQuery returns -1 for a SET statement, since it changes no
                ' rows; this stub returns 0.
                Return 0
            End If
            Return Named().ExecuteNonQuery()
        End Function

        Public Function ExecuteReader() As IDataReader Implements IDbCommand.ExecuteReader
            Return Named().ExecuteReader()
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
            Return Named().ExecuteReader(behavior)
        End Function

        Public Function ExecuteScalar() As Object Implements IDbCommand.ExecuteScalar
            Return Named().ExecuteScalar()
        End Function

        Public Sub Cancel() Implements IDbCommand.Cancel
            mCommand.Cancel()
        End Sub

        Public Sub Prepare() Implements IDbCommand.Prepare
            mCommand.Prepare()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mCommand.Dispose()
        End Sub

        'SQL Server takes "name" for "@name"; SQLite needs the prefix. The caller's parameters stay as
        'they are: the statement runs as a copy with the prefixed names.
        Private Function Named() As SqliteCommand
            Dim Command As SqliteCommand = mCommand.Connection.CreateCommand()
            Command.CommandText = mCommand.CommandText
            Command.Transaction = mCommand.Transaction
            For Each Param As SqliteParameter In mCommand.Parameters
                Command.Parameters.AddWithValue(If(Param.ParameterName.StartsWith("@"), "", "@") & Param.ParameterName, Param.Value)
            Next
            Return Command
        End Function
    End Class

End Class
