' Stand-in for FenvoRix.Foundation (the maker's framework, not to be had here): iteration logs
' with their events, sorting, and the processor state that the service host keeps per
' processor. Called members only.
Imports System.Data.SqlClient

Public Class IterationLogEvent
    Public Property EventType As Integer
    Public Property ObjectAlias As String
    Public Property Action As String
    Public Property Description As String
    Public Property ErroneousEntry As Boolean
End Class

''' <summary>The events of one event type of an iteration log.</summary>
Public Class IterationLogEventCollection
    Inherits List(Of IterationLogEvent)

    Public Sub New(eventType As Integer)
        Me.EventType = eventType
    End Sub

    Public ReadOnly Property EventType As Integer
End Class

''' <summary>
''' The log of one iteration of a scheduled job: its start, end, description and events, grouped
''' by event type.
''' </summary>
Public MustInherit Class IterationLog
    Public Shared ReadOnly IterationStartDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of IterationLog, Date)(Function(l) l.IterationStart)

    Public Property ID As Long?

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="IterationStartUTC")>
    Public Property IterationStart As Date
    Public Property IterationEnd As Date
    Public Property Description As String
    Public Property ErroneousIteration As Boolean

    Public Sub StartIteration()
        IterationStart = Date.Now
    End Sub

    Public Sub FinishIteration()
        IterationEnd = Date.Now
    End Sub
    ''' <summary>
    ''' Stores the log in its table and its events in the table of the same name with "Event"
    ''' after it, over the connection given or one from the gateway connectivity.
    ''' </summary>
    Public Function Save(Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing) As Long
        If sqlConn Is Nothing Then
            Using connection = GetGatewayConnectivity().GetSqlConnection()
                connection.Open()
                Return Save(connection, Nothing)
            End Using
        End If
        ID = Convert.ToInt64(SqlHelper.Scalar($"INSERT INTO [dbo].[{DatabaseTableName}] ([IterationStartUTC], [IterationEndUTC], [Description], [ErroneousIteration]) VALUES (@p0, @p1, @p2, @p3); SELECT CAST(SCOPE_IDENTITY() AS bigint)",
                                              sqlConn, sqlTrans, New Object() {IterationStart.ToUniversalTime(), IterationEnd.ToUniversalTime(), If(Description, ""), ErroneousIteration}))
        For Each logEvent In GetLogEventCollections().SelectMany(Function(c) c.Select(Function(e) (c.EventType, e)))
            SqlHelper.Execute($"INSERT INTO [dbo].[{DatabaseTableName}Event] ([IterationLogID], [EventType], [ObjectAlias], [Action], [Description], [ErroneousEntry]) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                              sqlConn, sqlTrans, New Object() {ID, logEvent.EventType, If(logEvent.e.ObjectAlias, ""), If(logEvent.e.Action, ""), If(logEvent.e.Description, ""), logEvent.e.ErroneousEntry})
        Next
        Return ID.Value
    End Function


    Protected MustOverride Function GetLogEventCollections() As IEnumerable(Of IterationLogEventCollection)
    Protected MustOverride ReadOnly Property DatabaseTableName As String
    Protected MustOverride Function GetGatewayConnectivity() As ConnectivitySqlConnection

    ''' <summary>A new log starts each event type with an empty collection.</summary>
    Protected Sub EnsureLogEventsAreLateLoaded(eventType As Integer, ByRef collection As IterationLogEventCollection)
        If collection IsNot Nothing Then Return
        collection = New IterationLogEventCollection(eventType)
    End Sub
End Class

''' <summary>Orders entities by one property, ascending or descending.</summary>
Public Class SortingSupporter(Of T)
    Implements IComparer(Of T)

    Private ReadOnly m_Property As Reflection.PropertyInfo
    Private ReadOnly m_Direction As ComponentModel.ListSortDirection

    Private Sub New(propertyName As String, direction As ComponentModel.ListSortDirection)
        m_Property = GetType(T).GetProperty(propertyName)
        m_Direction = direction
    End Sub

    Public Shared Function Create(propertyName As String, direction As ComponentModel.ListSortDirection) As SortingSupporter(Of T)
        Return New SortingSupporter(Of T)(propertyName, direction)
    End Function

    Public Function Compare(x As T, y As T) As Integer Implements IComparer(Of T).Compare
        Dim result = Comparer.Default.Compare(m_Property.GetValue(x), m_Property.GetValue(y))
        Return If(m_Direction = ComponentModel.ListSortDirection.Descending, -result, result)
    End Function
End Class

''' <summary>Hands out connections to the service database for processor states.</summary>
Public Class CsServiceIterationProcessor
    Public Shared Property GetSqlConnectionFunction As Func(Of SqlConnection)
End Class

''' <summary>
''' The stored state of one processor of the service host: whether it runs, how often, and when
''' it last started and completed (UTC).
''' </summary>
Public Class CsServiceIterationProcessorState
    Inherits BusinessEntityBaseWithSavePattern

    Public Shared ReadOnly IDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Integer)(Function(s) s.ID)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, String)(Function(s) s.Name)
    Public Shared ReadOnly EnabledDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Boolean)(Function(s) s.Enabled)
    Public Shared ReadOnly PollingIntervalDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Integer)(Function(s) s.PollingInterval)
    Public Shared ReadOnly StatusDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Integer)(Function(s) s.Status)
    Public Shared ReadOnly LastStartedUTCDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Date?)(Function(s) s.LastStartedUTC)
    Public Shared ReadOnly LastCompletedUTCDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Date?)(Function(s) s.LastCompletedUTC)
    Public Shared ReadOnly LastDurationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Integer?)(Function(s) s.LastDuration)

    Public ReadOnly Property ID As Integer
        Get
            Return If(IsDataKeyInitialised(), GetDataKey(Of Integer)().Element1.GetValueOrDefault(), 0)
        End Get
    End Property

    Public Property Name As String
        Get
            Return GetValue(Of String)(NameDescriptor)
        End Get
        Set(value As String)
            SetValue(NameDescriptor, value)
        End Set
    End Property

    Public Property Enabled As Boolean
        Get
            Return GetValue(Of Boolean)(EnabledDescriptor)
        End Get
        Set(value As Boolean)
            SetValue(EnabledDescriptor, value)
        End Set
    End Property

    ''' <summary>Seconds between iterations.</summary>
    Public Property PollingInterval As Integer
        Get
            Return GetValue(Of Integer)(PollingIntervalDescriptor)
        End Get
        Set(value As Integer)
            SetValue(PollingIntervalDescriptor, value)
        End Set
    End Property

    Public Property Status As Integer
        Get
            Return GetValue(Of Integer)(StatusDescriptor)
        End Get
        Set(value As Integer)
            SetValue(StatusDescriptor, value)
        End Set
    End Property

    Public Property LastStartedUTC As Date?
        Get
            Return GetValue(Of Date?)(LastStartedUTCDescriptor)
        End Get
        Set(value As Date?)
            SetValue(LastStartedUTCDescriptor, value)
        End Set
    End Property

    Public Property LastCompletedUTC As Date?
        Get
            Return GetValue(Of Date?)(LastCompletedUTCDescriptor)
        End Get
        Set(value As Date?)
            SetValue(LastCompletedUTCDescriptor, value)
        End Set
    End Property

    ''' <summary>Seconds that the last iteration took.</summary>
    Public Property LastDuration As Integer?
        Get
            Return GetValue(Of Integer?)(LastDurationDescriptor)
        End Get
        Set(value As Integer?)
            SetValue(LastDurationDescriptor, value)
        End Set
    End Property

    Private Shared ReadOnly Property StateDescriptors As BusinessEntityPropertyDescriptor()
        Get
            Return {NameDescriptor, EnabledDescriptor, PollingIntervalDescriptor, StatusDescriptor, LastStartedUTCDescriptor, LastCompletedUTCDescriptor, LastDurationDescriptor}
        End Get
    End Property

    ''' <summary>A load builder that reads the state columns; the derived class sets the factory.</summary>
    Public Shared Shadows Function GetLoadBuilder(Of T As CsServiceIterationProcessorState)() As SqlLoadBuilderWithContext(Of T)
        Dim builder = BusinessEntityBaseWithSavePattern.GetLoadBuilder(Of T)()
        For Each descriptor In StateDescriptors
            builder.AddColumn(Of Object)(descriptor, Sub(s, v) s.SetValue(descriptor, v))
        Next
        Return builder
    End Function

    Protected Overrides Function GetNewDataKey() As DataKey
        Dim key As New DataKey(Of Integer)
        key.Element1 = key.GetNewElement(IDDescriptor, ID)
        Return key
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder = MyBase.GetSaveBuilder()
        builder.AddColumn(IDDescriptor, ID).IsPrimaryKeyColumn = True
        For Each descriptor In StateDescriptors
            builder.AddColumn(descriptor, GetValue(Of Object)(descriptor))
        Next
        Return builder
    End Function

    Public Overridable Sub UpdateHostMachineNameIfSupported()
    End Sub

    Public Overridable Sub Reload()
    End Sub
End Class
