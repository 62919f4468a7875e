' Presents a persistent queue of tag observations kept in a SQL Server Compact file under a given
' root folder. The constructor fixes the file path, the connection string and the shared table
' list; Open creates the file if needed, connects, syncs the schema and loads the row count, and
' Shutdown closes the connection so the next Open syncs again. Add, TryGetNext and Remove delegate
' to the nested SqlCeTagStore, and a caller reads the earliest entry with TryGetNext, then deletes
' it with Remove using the returned key. A cached count, adjusted on success and recounted from
' the database on failure, drives the ReadyHandle event, which stays set while rows remain.
Option Explicit On

Imports System.IO

Imports RenleTro
Imports RenleTro.CabineTRACK
Imports RenleTro.CabineTRACK.CALVENEX

Namespace Rfid.Records
Partial Friend NotInheritable Class TagObservationStore

#Region " Class Members "

    ''' <summary>
    ''' Shared by all instances and read by the nested SqlCeTagStore; each constructor replaces it
    ''' with a new list holding the same two entries keyed by table name.
    ''' </summary>
    Private Shared mSqlCommandList As SortedList(Of String, String)

    Private mDatabaseFileName As String
    Private mConnectionString As String

    Private mSchemaChecked As Boolean
    Private mConnectionManager As SqlCeTagStore
    ''' <summary>
    ''' Manual-reset event exposed as ReadyHandle; after construction its state changes only through
    ''' the mTotalTagObsRecordCount setter.
    ''' </summary>
    Private mSignal As System.Threading.ManualResetEvent

    ''' <summary>
    ''' Backing field for the cached count; assign through mTotalTagObsRecordCount so that the event
    ''' state follows the count.
    ''' </summary>
    Private _TotalTagObsRecordCount As Integer

#End Region

#Region " Constructor Logic  "

    Public Sub New(ByVal rootFolderName As String)

        mSchemaChecked = False

        mConnectionManager = New SqlCeTagStore()
        ' Starts unsignaled, which matches the initial count of zero written directly to the
        ' backing field.
        mSignal = New System.Threading.ManualResetEvent(False)

        _TotalTagObsRecordCount = 0

        ' Initialize command list (table name, create command)
        mSqlCommandList = New SortedList(Of String, String)()

        mSqlCommandList.Add( _
            "TagObservationLog", _
            CreateTableCommand1 _
        )

        mSqlCommandList.Add( _
            "TagObservationLogDetail", _
            CreateTableCommand2 _
        )

        mDatabaseFileName = Path.Combine( _
            rootFolderName, _
            ConnectionManagerKey _
        )

        ' Example: root folder C:\Data gives the Data Source
        ' C:\Data\TagObservationStoreCALVENEX.sdf.
        mConnectionString = "Data Source=" & mDatabaseFileName & ";Persist Security Info=False;"

    End Sub

#End Region

#Region " Public Properties "

    Public ReadOnly Property Count As Integer
        Get
            Return mTotalTagObsRecordCount
        End Get
    End Property

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return mTotalTagObsRecordCount = 0
        End Get
    End Property

    Public ReadOnly Property ReadyHandle As System.Threading.WaitHandle
        Get
            Return mSignal
        End Get
    End Property

#End Region

#Region " Public Methods "

    Public Sub Open()

        If Not mConnectionManager.TableExists(mDatabaseFileName) Then

            Dim created As Boolean = mConnectionManager.CreateDatabase( _
                mDatabaseFileName, _
                mConnectionString _
            )

        End If

        mConnectionManager.Connect(mConnectionString)

        If mConnectionManager.IsConnected Then

            If Not mSchemaChecked Then

                ' If the sync fails, mSchemaChecked stays False and the next Open tries again;
                ' Shutdown clears it so that a reconnect checks the schema once more.
                mSchemaChecked = mConnectionManager.SyncSchema()

            End If

            mTotalTagObsRecordCount = mConnectionManager.CountRows()

        Else

            mTotalTagObsRecordCount = 0

        End If

    End Sub

    Public Sub Shutdown()

        mConnectionManager.DisposeConnectionObject()

        mSchemaChecked = False

    End Sub

    ' Tag Observation methods
    Public Sub Add( _
        ByVal c As TagObservation _
      )

        If mConnectionManager.InsertObservation(c) Then

            ' On success the cached count is raised without a query; going from 0 to 1 also sets
            ' the ready event.
            mTotalTagObsRecordCount += 1

        Else

            Logger.Log( _
                Logger.LogLevel.Error, _
                "AddTagObservation: Observation add failed ({0})", _
                c _
            )

            ' After a failure the count is reread from the database, because the master row may
            ' have been written even though the call returned False.
            mTotalTagObsRecordCount = mConnectionManager.CountRows()

        End If

    End Sub

    Public Sub Add( _
        ByVal a As TagActivity _
      )

        Dim c As TagObservation = TagObservation.FromTagActivity( _
            a _
        )

        Add(c)

    End Sub

    ''' <summary>
    ''' Leaves the cached count unchanged; the entry stays stored until Remove is called with the
    ''' returned key.
    ''' </summary>
    Public Function TryGetNext( _
        ByRef identKey As Integer, _
        ByRef c As TagObservation _
      ) As Boolean

        Return mConnectionManager.TryReadObservation( _
            identKey, _
            c _
        )

    End Function

    Public Sub Remove( _
        ByVal identKey As Integer _
      )

        If mConnectionManager.DeleteObservation( _
            identKey _
        ) Then

            ' Going from 1 to 0 resets ReadyHandle, so consumers waiting on it block until the
            ' next Add.
            mTotalTagObsRecordCount -= 1

        Else

            Logger.Log( _
                Logger.LogLevel.Error, _
                "PopFirstObservation: Observation removal failed ({0})", _
                identKey _
            )

            mTotalTagObsRecordCount = mConnectionManager.CountRows()

        End If

    End Sub

#End Region

#Region " Private Properties "

    ''' <summary>
    ''' Every assignment also drives mSignal: a value above zero sets the event, and zero or a
    ''' negative value resets it.
    ''' </summary>
    Private Property mTotalTagObsRecordCount As Integer
        Get
            Return _TotalTagObsRecordCount
        End Get
        Set(ByVal value As Integer)

            _TotalTagObsRecordCount = value

            If _TotalTagObsRecordCount > 0 Then

                Dim b As Boolean = mSignal.Set()

            Else

                mSignal.Reset()

            End If
        End Set
    End Property

#End Region

End Class
End Namespace
