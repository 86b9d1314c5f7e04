Imports System.Data.SqlClient
Imports FenvoRix.Foundation

''' <summary>
''' Checks the schema upgrade against real databases. A new database upgraded to version 8 must hold
''' the rows the scripts define, with bigint log IDs and unique instance codes, and a second upgrade
''' of the service database must change nothing. The version test compares database and program
''' versions before an upgrade, after it, and after the stored version is set past the program's.
''' Rows flattens query results into one string, so each expectation is a single comparison.
''' </summary>
Public Class DatabaseSchemaTests
    Inherits DatabaseTests

    <Fact>
    Public Sub NewDatabaseUpgradedToEightHoldsWhatTheScriptsDefine()
        Using connection = Open(Recreate("OnSiteServiceSchemaTests"))
            ' Expected to return 8 here, and 0 in the second-upgrade test where nothing is left to
            ' do.
            Assert.Equal(8, OnSiteServiceDatabaseSchemaManagement.Instance().UpgradeDatabase(connection))

            Assert.Equal(8, Scalar(connection, "SELECT DatabaseVersion FROM VersionInformation WHERE KeyID = 1"))
            Assert.Equal(DBNull.Value, Scalar(connection, "SELECT ConcurrencySemaphore FROM VersionInformation WHERE KeyID = 1"))
            Assert.Equal("0,0;0,2;0,3;0,4", Rows(connection, "SELECT DomainNumber, CodeNumber FROM Code ORDER BY DomainNumber, CodeNumber"))
            Assert.Equal("1,20,5", Rows(connection, "SELECT Integer1, Integer2, Integer3 FROM Code WHERE DomainNumber = 0 AND CodeNumber = 4"))
            Assert.Equal("Email Options,25,False", Rows(connection, "SELECT Name, Integer1, Boolean1 FROM Code WHERE DomainNumber = 0 AND CodeNumber = 2"))
            Assert.Equal("1;2", Rows(connection, "SELECT ID FROM ProcessorState ORDER BY ID"))
            Assert.Equal("3,60;4,60;5,1800;6,300", Rows(connection, "SELECT ID, PollingInterval FROM InstanceProcessorState WHERE InstanceID = 'cce4885d-c29d-4f9a-909b-2ea2cd140987' ORDER BY ID"))
            Assert.Equal("Default Instance", Scalar(connection, "SELECT Code FROM Instance"))
            Assert.Equal("Service Provider Override Schedule,0", Rows(connection, "SELECT Name, ScheduleType FROM Schedule"))

            ' The log IDs are bigint, and an instance code is unique.
            Execute(connection, "INSERT INTO ReportEmailerIterationLog (ID, IterationStartUTC, IterationEndUTC, Description, ErroneousIteration) VALUES (3000000000, GETDATE(), GETDATE(), 'big', 'FALSE')")
            Execute(connection, "INSERT INTO ReportEmailerIterationLogEvent (IterationLogID, EventType, ObjectAlias, Action, Description, ErroneousEntry) VALUES (3000000000, 0, 'a', 'b', 'c', 'FALSE')")
            Dim duplicate = Assert.Throws(Of SqlException)(Function() Execute(connection, "INSERT INTO Instance (Code, Description) VALUES ('Default Instance', 'again')"))
            ' 2627 is SQL Server's number for a unique-key violation.
            Assert.Equal(2627, duplicate.Number)
        End Using
    End Sub

    <Fact>
    Public Sub SecondUpgradeChangesNothing()
        Using connection = Open(ServiceConnectionString)
            Dim before = Rows(connection, "SELECT DomainNumber, CodeNumber, Name, Integer1 FROM Code ORDER BY 1, 2")
            Assert.Equal(0, OnSiteServiceDatabaseSchemaManagement.Instance().UpgradeDatabase(connection))
            Assert.Equal(before, Rows(connection, "SELECT DomainNumber, CodeNumber, Name, Integer1 FROM Code ORDER BY 1, 2"))
            ' Still four instance processor-state rows, so the upgrade added no duplicates.
            Assert.Equal(4, Scalar(connection, "SELECT COUNT(*) FROM InstanceProcessorState"))
        End Using
    End Sub

    <Fact>
    Public Sub VersionMatchTellsCurrentOlderAndNewerDatabasesApart()
        Assert.Equal(DatabaseSchemaManagement.DatabaseSchemaMismatchEnum.Match, OnSiteServiceBusinessEntityBase.Connectivity.DoOnSiteServiceDatabaseAndProgramVersionMatch())
        Using connection = Open(Recreate("OnSiteServiceVersionTests"))
            Dim schema = OnSiteServiceDatabaseSchemaManagement.Instance()
            Assert.Equal(DatabaseSchemaManagement.DatabaseSchemaMismatchEnum.DatabaseOlderThanProgram, schema.GetDatabaseSchemaVersionMatch(connection))
            ' Before the upgrade Load is expected to return Nothing rather than fail.
            Assert.Null(InstanceServiceIterationProcessorState.Load(connection))
            schema.UpgradeDatabase(connection)
            ' Load is expected to need only InstanceProcessorState: with ProcessorState dropped it
            ' still returns the four rows.
            Execute(connection, "DROP TABLE ProcessorState")
            Assert.Equal(4, InstanceServiceIterationProcessorState.Load(connection).Count)
            ' Version 9 is newer than the program's 8, so the match flips to
            ' DatabaseNewerThanProgram.
            Execute(connection, "UPDATE VersionInformation SET DatabaseVersion = 9")
            Assert.Equal(DatabaseSchemaManagement.DatabaseSchemaMismatchEnum.DatabaseNewerThanProgram, schema.GetDatabaseSchemaVersionMatch(connection))
        End Using
    End Sub

    Private Shared Function Rows(connection As SqlConnection, sql As String) As String
        Dim result As New List(Of String)
        Using cmd As New SqlCommand(sql, connection)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    result.Add(String.Join(",", Enumerable.Range(0, reader.FieldCount).Select(Function(i) Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        ' Columns are joined by commas and rows by semicolons; rows (0,0) and (0,2) give
        ' "0,0;0,2", and a NULL column becomes an empty string.
        Return String.Join(";", result)
    End Function
End Class
