Imports System.Data.Odbc
Imports DataAccess
Imports RenleTro.Data
Imports RenleTro.Logger

'Needs the PostgreSQL database that .ci/run starts (connection string: Program.DefaultConnection)
Public Class DataTests

    <Fact>
    Public Sub OdbcStoreWritesReadsAndLogsFailures()
        ' A fresh directory per run, so the log file read below holds only this test's lines.
        Dim LogDir As String = Path.Combine(Path.GetTempPath(), "odbc-" & Guid.NewGuid().ToString("N"))
        Dim LogFile As New FileLogger(LogLevel.Debug, LogDir, "DataTests")
        ' AppLogger is shared by all tests, so the logger is removed again in Finally even when an
        ' assertion fails.
        AppLogger.Add(LogFile)
        Dim Store As New ReadingStore
        Try
            Store.OpenDatabase(Program.DefaultConnection)
            Assert.True(Store.IsOpen)
            Store.CreateTable()
            Assert.Equal(1, Store.Add(1, "A-01", "it's fine", New Date(2024, 3, 5, 13, 45, 10, 123)))
            Store.Add(2, "B-02-LONGER", "this note is longer than its column", New Date(2024, 1, 1))
            Store.Add(3, "C-03", Nothing, Date.MinValue)
            Assert.Equal(3, Store.Count())
            ' The expected strings trace the column widths: "B-02-LONGER" comes back as the 8
            ' characters "B-02-LON", and the note comes back cut to the 20 characters "this note
            ' is longer ". Both Nothing and Date.MinValue come back as "(null)".
            Assert.Equal({"1 A-01 it's fine 2024-03-05 13:45:10.123", "2 B-02-LON this note is longer  2024-01-01 00:00:00.000", "3 C-03 (null) (null)"}, Store.Notes())
            Assert.Equal(3, CInt(Store.ExecuteSingleItemQuery("select max(id) from reading")))

            ' A failing statement gives 0 instead of throwing, and its details go to the
            ' registered loggers, which the asserts below read from the file.
            Assert.Equal(0, Store.ExecuteNonQuery("insert into nowhere values (1)"))
            Dim Logged As String = File.ReadAllText(LogFile.CurrentLogFileName)
            Assert.Contains("ODBC Database Error [TID:", Logged)
            Assert.Contains("]: 1", Logged)
            ' SQLState 42P01 is PostgreSQL's code for an undefined table.
            Assert.Contains("SQLError #0: NativeError:1, SQLState:42P01, Message:""ERROR: relation ""nowhere""", Logged)
            Assert.Contains("Failed SQL CMD: insert into nowhere values (1)", Logged)
        Finally
            AppLogger.Remove(LogFile)
            Store.CloseDatabase()
        End Try
        Assert.False(Store.IsOpen)
    End Sub

    <Fact>
    Public Sub ConnectTimeoutIsAddedOnce()
        ' The quotes around the value are dropped and the timeout is appended. The second call
        ' shows that a string already carrying Connect Timeout gets no second copy.
        Assert.Equal("Data Source=x; Connect Timeout=30", SetSqlConnectTimeout("Data Source=""x""", 30))
        Assert.Equal("Data Source=x; Connect Timeout=30", SetSqlConnectTimeout("Data Source=x; Connect Timeout=30", 30))
    End Sub

    ''' <summary>
    ''' Each call makes a new SQLite file through the stub with one table "copied". The default id
    ''' column is an INTEGER PRIMARY KEY, which the stub treats as an identity, and Check adds a
    ''' constraint to the name column.
    ''' </summary>
    Private Function Destination(ByVal Check As String, Optional ByVal Id As String = "id integer primary key") As SqlServerDestination.SqlServerConnection
        Dim Connection As New SqlServerDestination.SqlServerConnection(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db"))
        Connection.Open()
        Using Cmd As IDbCommand = Connection.CreateCommand()
            Cmd.CommandText = "create table copied (" & Id & ", name varchar(8) " & Check & ", made datetime)"
            Cmd.ExecuteNonQuery()
        End Using
        Return Connection
    End Function

    Private Function Rows(ByVal Connection As IDbConnection) As List(Of String)
        Dim Result As New List(Of String)
        Connection.Open()
        Using Cmd As IDbCommand = Connection.CreateCommand()
            Cmd.CommandText = "select id, name, made from copied order by id"
            Using Reader As IDataReader = Cmd.ExecuteReader()
                While Reader.Read()
                    ' Dates print as yyyy-MM-dd and a null date prints as "null", so each row
                    ' becomes one comparable string.
                    Result.Add(String.Format("{0} {1} {2}", Reader(0), Reader(1), If(IsDBNull(Reader(2)), "null", CDate(Reader(2)).ToString("yyyy-MM-dd"))))
                End While
            End Using
        End Using
        Return Result
    End Function

    <Fact>
    Public Sub CopyTableKeepsIdentitiesAndRollsBackOnAFailingRow()
        Dim Source As New OdbcConnection(Program.DefaultConnection)
        Source.Open()
        ' Row 9 carries a date in the year 1700 and row 12 the name 'bad'. These two rows drive
        ' the null-date and rollback cases below.
        Using Cmd As New OdbcCommand("drop table if exists copied; create table copied (id int, name varchar(8), made timestamp); " &
                                     "insert into copied values (7, 'seven', '2024-02-03'), (9, 'nine', '1700-01-01'), (12, 'bad', '2024-02-05')", Source)
            Cmd.ExecuteNonQuery()
        End Using

        Dim Good = Destination("")
        Assert.True(CopyTable(Source, "select * from copied where id < 10", Good, "copied"))
        ' The 1700 date is expected to arrive as null. SQL Server's datetime type starts at 1753.
        Assert.Equal({"7 seven 2024-02-03", "9 nine null"}, Rows(Good))
        Dim NoIdentity = Destination("", "id int")
        ' With "id int" the stub refuses identity_insert, yet the copy is still expected to
        ' succeed with the same rows.
        Assert.True(CopyTable(Source, "select * from copied where id < 10", NoIdentity, "copied"))
        Assert.Equal({"7 seven 2024-02-03", "9 nine null"}, Rows(NoIdentity))

        Dim Refusing = Destination("check (name <> 'bad')")
        ' This overload copies every source row, so row 12 breaks the check constraint. The empty
        ' result shows that rows 7 and 9, inserted before it, were rolled back.
        Assert.False(CopyTable(Source, Refusing, "copied"))
        Assert.Empty(Rows(Refusing))
    End Sub

End Class
