' Example of RenleTro.Data: a table of readings kept in PostgreSQL through ODBC
' (ODBCConnectionManager), copied into a SQL Server database with its identity values (Misc).
' Usage: DataAccess.exe [ODBC connection string] [SQL Server destination file]
Imports System.Data.Odbc
Imports RenleTro.Data
Imports RenleTro.Logger

''' <summary>
''' Statements on the reading table, built on the inherited ODBCConnectionManager methods.
''' </summary>
Public Class ReadingStore
    Inherits ODBCConnectionManager

    Public Function CreateTable() As Integer
        ' Dropping first lets the create succeed on every run; only the create's result is
        ' returned.
        ExecuteNonQuery("drop table if exists reading")
        Return ExecuteNonQuery("create table reading (id int primary key, station varchar(8), note varchar(20), taken timestamp(3))")
    End Function

    Public Function Add(ByVal Id As Integer, ByVal Station As String, ByVal Note As String, ByVal Taken As Date) As Integer
        ' Values are written into the statement text through AsValueString; the lengths 8 and 20
        ' match the station and note columns.
        Return ExecuteNonQuery(String.Format("insert into reading values ({0}, {1}, {2}, {3})", AsValueString(Id),
            AsValueString(Station, 8, False), AsValueString(Note, 20, True), AsValueString(Taken, FULL_DATETIME_FORMAT, True)))
    End Function

    Public Function Count() As Integer
        Return ExecuteCountQuery("select count(*) from reading")
    End Function

    Public Function Notes() As List(Of String)
        Dim Result As New List(Of String)
        ' Using disposes the reader when the loop ends or throws.
        Using Reader As OdbcDataReader = ExecuteQuery("select id, station, note, taken from reading order by id")
            While Reader.Read()
                ' Columns are read by position in select order: 0 id, 1 station, 2 note, 3 taken.
                ' A null taken prints "(null)", and any other is formatted with
                ' FULL_DATETIME_FORMAT, the format used on insert.
                Result.Add(String.Format("{0} {1} {2} {3}", Reader(0), GetStringValue(Reader(1), ""),
                    GetStringValue(Reader(2), "(null)"), If(IsDBNull(Reader(3)), "(null)", CDate(Reader(3)).ToString(FULL_DATETIME_FORMAT))))
            End While
        End Using
        Return Result
    End Function
End Class

Public Module Program

    Public Const DefaultConnection As String = "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=renletro;Uid=renletro;Pwd=renletro;"

    Function Main(ByVal Args() As String) As Integer
        ' Both arguments are positional and optional, so the defaults are used when they are left
        ' out.
        Dim ConnectionString As String = If(Args.Length > 0, Args(0), DefaultConnection)
        Dim DestinationFile As String = If(Args.Length > 1, Args(1), "destination.db")
        ' Trace output, including the errors that VBUtils.ReportError writes, then appears on the
        ' console.
        Trace.Listeners.Add(New ConsoleTraceListener())

        Dim Store As New ReadingStore
        Store.OpenDatabase(ConnectionString)
        ' Exit code 1 when the connection could not be opened.
        If Not Store.IsOpen Then
            Console.WriteLine("Not connected")
            Return 1
        End If
        Store.CreateTable()
        ' These rows try an apostrophe in the note, a station and a note longer than their
        ' columns, an early date, a Nothing note and Date.MinValue.
        Store.Add(1, "A-01", "it's fine", New Date(2024, 3, 5, 13, 45, 10, 123))
        Store.Add(2, "B-02-LONGER", "this note is longer than its column", New Date(1700, 1, 1))
        Store.Add(3, "C-03", Nothing, Date.MinValue)
        Console.WriteLine("Rows: {0}", Store.Count())
        For Each Line As String In Store.Notes()
            Console.WriteLine(Line)
        Next
        Console.WriteLine("Max id: {0}", Store.ExecuteSingleItemQuery("select max(id) from reading"))
        ' A table that does not exist, to print what ExecuteNonQuery returns when a statement
        ' fails.
        Console.WriteLine("Failing statement: {0}", Store.ExecuteNonQuery("insert into nowhere values (1)"))
        Store.CloseDatabase()
        Console.WriteLine("Open after close: {0}", Store.IsOpen)

        Console.WriteLine(SetSqlConnectTimeout("Data Source=station;Initial Catalog=qv", 30))
        Dim Destination As New SqlServerDestination.SqlServerConnection(DestinationFile)
        Destination.Open()
        ' Using disposes the command after the table is recreated.
        Using Cmd As IDbCommand = Destination.CreateCommand()
            ' The destination gets the same columns, with datetime for taken.
            Cmd.CommandText = "drop table if exists reading; create table reading (id integer primary key, station varchar(8), note varchar(20), taken datetime)"
            Cmd.ExecuteNonQuery()
        End Using
        ' The source is a new OdbcConnection on the same string, separate from Store, which was
        ' closed above.
        Console.WriteLine("Copied: {0}", CopyTable(New OdbcConnection(ConnectionString), Destination, "reading"))
        Return 0
    End Function

End Module
