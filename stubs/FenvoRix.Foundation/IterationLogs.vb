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
''' it last started and completed.
''' </summary>
Public Class CsServiceIterationProcessorState
    Inherits BusinessEntityBaseWithSavePattern

    Public Shared ReadOnly IDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsServiceIterationProcessorState, Integer)(Function(s) s.ID)

    Public ReadOnly Property ID As Integer
        Get
            Return If(IsDataKeyInitialised(), GetDataKey(Of Integer)().Element1.GetValueOrDefault(), 0)
        End Get
    End Property

    Public Property Name As String
    Public Property Enabled As Boolean
    Public Property PollingInterval As Integer
    Public Property Status As Integer
    Public Property LastStartedUTC As Date?
    Public Property LastCompletedUTC As Date?
    Public Property LastDuration As Integer?
    Public Property StartDelay As Integer

    Public Overridable Sub UpdateHostMachineNameIfSupported()
    End Sub

    Public Overridable Sub Reload()
    End Sub
End Class
