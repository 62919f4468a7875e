' Holds the database file name and the SQL Server Compact CREATE TABLE statements for the two
' tables: TagObservationLog, with one row per observation keyed by IDENTITY(1,1), and
' TagObservationLogDetail, whose IdentKey holds that key for the sub-code rows.
Option Explicit On

Namespace Rfid.Records
Partial Class TagObservationStore

#Region " SQL Server CE Literals "

    Private Const ConnectionManagerKey As String = "TagObservationStoreCALVENEX.sdf"

    Private Const CreateTableCommand1 As String = _
        "CREATE TABLE TagObservationLog " +
        "( Timestamp datetime NOT NULL, " +
        "TagId nvarchar(60) NOT NULL, " +
        "StationName nvarchar(20) NOT NULL, " +
        "ReaderId int NOT NULL, " +
        "Antenna int NOT NULL, " +
        "ObsType nchar(1) NOT NULL, " +
        "Location nvarchar(20), " +
        "UserId nvarchar(25), " +
        "LocationCode nvarchar(10), " +
        "DefectCode nvarchar(10), " +
        "Comment nvarchar(50), " +
        "GroupId nvarchar(10), " +
        "ProviderBasedScrap bit, " +
        "IdentKey int IDENTITY(1,1) PRIMARY KEY )"

    ''' <summary>
    ''' No key or foreign key is declared here, so the link to TagObservationLog exists only through
    ''' the IdentKey values written on insert and deleted on removal.
    ''' </summary>
    Private Const CreateTableCommand2 As String = _
        "CREATE TABLE TagObservationLogDetail " +
        "( IdentKey int NOT NULL, " +
        "Code1 nvarchar(10) NOT NULL, " +
        "Code2 nvarchar(10) NOT NULL, " +
        "Flag1 bit )"

#End Region

End Class
End Namespace
