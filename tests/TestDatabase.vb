Imports System.Configuration
Imports System.Data.SqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests that reach the databases through the configured connectivity: the run's databases are
''' made before any test of the class opens a connection, so none is dropped under a pooled session.
''' </summary>
Public MustInherit Class DatabaseTests
    Protected Sub New()
        Dim unused = ServiceConnectionString & CompanionConnectionString
    End Sub
End Class

''' <summary>
''' The databases of a test run on the SQL Server stand-in: the service database named in
''' App.config, made anew and upgraded once per run, and spare databases made on demand.
''' </summary>
Public Module TestDatabase
    Private ReadOnly s_Service As New Lazy(Of String)(Function()
                                                          Dim connectionString = ConfigurationManager.ConnectionStrings("OnSite Service Connection").ConnectionString
                                                          Recreate(New SqlConnectionStringBuilder(connectionString).InitialCatalog)
                                                          Using connection As New SqlConnection(connectionString)
                                                              connection.Open()
                                                              OnSiteServiceDatabaseSchemaManagement.Instance().UpgradeDatabase(connection)
                                                          End Using
                                                          Return connectionString
                                                      End Function)

    Private ReadOnly s_Companion As New Lazy(Of String)(Function()
                                                            Dim connectionString = Recreate(New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("OnSite Connection").ConnectionString).InitialCatalog)
                                                            Using connection As New SqlConnection(connectionString)
                                                                connection.Open()
                                                                OnSiteBusinessEntities.OnSiteBusinessEntityBase.CreateCompanionSchema(connection)
                                                            End Using
                                                            Return connectionString
                                                        End Function)

    ''' <summary>The companion database of App.config, with the stand-in's companion tables.</summary>
    Public ReadOnly Property CompanionConnectionString As String
        Get
            Return s_Companion.Value
        End Get
    End Property

    ''' <summary>The upgraded service database of App.config.</summary>
    Public ReadOnly Property ServiceConnectionString As String
        Get
            Return s_Service.Value
        End Get
    End Property

    ''' <summary>An empty database of that name, on the same server.</summary>
    Public Function Recreate(name As String) As String
        Dim builder As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("OnSite Service Connection").ConnectionString) With {.InitialCatalog = "master"}
        Using connection As New SqlConnection(builder.ConnectionString)
            connection.Open()
            Execute(connection, $"DROP DATABASE IF EXISTS [{name}]")
            Execute(connection, $"CREATE DATABASE [{name}]")
        End Using
        builder.InitialCatalog = name
        Return builder.ConnectionString
    End Function

    ''' <summary>Removes every report task with its links, schedule and events.</summary>
    Public Sub DeleteReportTasks(service As SqlConnection)
        For Each table In {"ReportEmailerTaskUserReference", "ReportEmailerTaskExecutiveReportReference", "ReportEmailerTaskStoredSearchFilter", "ReportEmailerTask"}
            Execute(service, $"DELETE FROM {table}")
        Next
        Execute(service, "DELETE FROM ScheduleEvent WHERE ScheduleID IN (SELECT ScheduleID FROM Schedule WHERE ScheduleType = 1)")
        Execute(service, "DELETE FROM Schedule WHERE ScheduleType = 1")
    End Sub

    Public Function Open(connectionString As String) As SqlConnection
        Dim connection As New SqlConnection(connectionString)
        connection.Open()
        Return connection
    End Function

    ''' <summary>Runs the SQL with the values bound as @p0, @p1 …</summary>
    Public Function Execute(connection As SqlConnection, sql As String, ParamArray values As Object()) As Integer
        Return Foundation.SqlHelper.Execute(sql, connection, Nothing, values)
    End Function

    Public Function Scalar(connection As SqlConnection, sql As String, ParamArray values As Object()) As Object
        Return Foundation.SqlHelper.Scalar(sql, connection, Nothing, values)
    End Function
End Module
