' Represents a stored schedule, keyed by a Guid, with a trimmed name, a type fixed at construction
' and a collection of ScheduleEvent items that decides when it runs. Rows come from the database
' through GetLoadBuilder's setters into the private fields, and go back out through
' GetSaveBuilder's columns. The events are loaded on the first read of Events. Save, cancel,
' end-load, validation and error checks include the events only once m_Events exists, while
' deletion forces them to load. Changes to the event list are reported as a Description change on
' the owning schedule.
Imports FenvoRix.Foundation

Public Class Schedule
    Inherits OnSiteServiceBusinessEntityBase

    ''' <summary>
    ''' Used by the load builder's factory, which then writes m_Name and m_ScheduleType directly, so
    ''' the schedule type comes from the database rather than from a constructor argument.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(scheduleType As ScheduleTypeEnum)
        Me.New()
        Me.m_ScheduleType = scheduleType
    End Sub

    Protected Overrides Function GetNewDataKey() As DataKey
        Dim retDataKey As DataKey(Of Guid) = New DataKey(Of Guid)
        ' Reading ScheduleID here on a new entity generates its Guid and caches it, so the key and
        ' later reads agree.
        retDataKey.Element1 = retDataKey.GetNewElement(ScheduleIDDescriptor, Me.ScheduleID)

        Return retDataKey
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public ReadOnly Property ScheduleID As Guid
        Get
            ' A loaded entity takes its ID from the initialised data key. A new one gets
            ' Guid.NewGuid() once, and the cached value is returned on every later read.
            If Not m_ScheduleID.HasValue Then
                m_ScheduleID = If(Me.IsDataKeyInitialised(), Me.GetDataKey(Of Guid)().Element1.Value, Guid.NewGuid())
            End If

            Return m_ScheduleID.Value
        End Get
    End Property
    Private m_ScheduleID As Guid?
    Public Shared ReadOnly ScheduleIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Schedule, Guid)(Function(a) a.ScheduleID)

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, maxLength:=255, isNullable:=False)>
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            ' Only non-empty values are trimmed, so Nothing stays Nothing. For example, "  Daily "
            ' is stored as "Daily", and setting "Daily" again afterwards raises no change because
            ' the strings are equal.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()

            If Not String.Equals(m_Name, value) Then
                m_Name = value
                ' Validation reads back through Me.Name after the assignment, so it checks the
                ' trimmed, stored value.
                ValidateStringProperty(NameDescriptor, Me.Name)
                OnPropertyChanged(NameDescriptor)
            End If
        End Set
    End Property
    Private m_Name As String
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Schedule, String)(Function(x) x.Name)

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=False)>
    Public ReadOnly Property ScheduleType As ScheduleTypeEnum
        Get
            Return m_ScheduleType
        End Get
    End Property
    ''' <summary>
    ''' There is no setter, so only the public constructor or the load builder can set this field.
    ''' </summary>
    Private m_ScheduleType As ScheduleTypeEnum
    Public Shared ReadOnly ScheduleTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Schedule, ScheduleTypeEnum)(Function(x) x.ScheduleType)

    Public Enum ScheduleTypeEnum
        System = 0
        ReportEmailer = 1
    End Enum

    Private Class ScheduledEventCollection
        Inherits BusinessEntityCollection(Of ScheduleEvent)

        Public Sub New(schedule As Schedule)
            ' The collection holds its owner only through a WeakReference, not a strong reference.
            Me.m_WeakScheduleReference = New WeakReference(schedule)
        End Sub

        Private m_WeakScheduleReference As WeakReference

        Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)
            MyBase.OnListChanged(e)
            ' Target is Nothing once the schedule has been collected, and the notification is then
            ' skipped.
            Dim schedule As Schedule = m_WeakScheduleReference.Target
            ' Description is built from the events, so any add, remove or change in the list
            ' reports Description as changed.
            If schedule IsNot Nothing Then schedule.OnPropertyChanged(DescriptionDescriptor)
        End Sub
    End Class

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property Events As BusinessEntityCollection(Of ScheduleEvent)
        Get
            ' The first read loads the events, so m_Events may still be Nothing before any caller
            ' touches this property.
            EnsureScheduleEventsAreLateLoaded()
            Return m_Events
        End Get
    End Property
    Private m_Events As ScheduledEventCollection
    Public Shared ReadOnly EventsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Schedule, BusinessEntityCollection(Of ScheduleEvent))(Function(x) x.Events)

    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property Description As String
        Get
            ' An empty list gives "No Events". Two events with summaries "Mon 09:00" and "Fri
            ' 17:00" give "Mon 09:00, Fri 17:00".
            If Events.IsNullOrEmpty Then
                Return "No Events"
            Else
                Return String.Join(", ", Events.Select(Function(e) e.Summary))
            End If
        End Get
    End Property
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Schedule, String)(Function(x) x.Description)

    Public Function ShouldRun(atTime As Date, Optional lastRunTime As Date? = Nothing) As Boolean
        ' The predicate is chosen once: ShouldEventOccur when a last run time is given, otherwise
        ' IsEventOccuring. The result is True as soon as any event passes, and a schedule with no
        ' events returns False. Reading Events here may trigger the lazy load.
        Return Events.Any(If(lastRunTime IsNot Nothing, Function(e) e.ShouldEventOccur(atTime, lastRunTime.Value), Function(e) e.IsEventOccuring(atTime)))
    End Function

#Region "Save/Load"
    Public Const SCHEDULE_DATABASE_TABLE As String = "Schedule"

    Public Overrides ReadOnly Property ShouldSaveEntity As Boolean
        Get
            ' A schedule needs saving if it changed itself or if its loaded events did. Events
            ' that were never loaded cannot force a save.
            If MyBase.ShouldSaveEntity Then
                Return True
            ElseIf m_Events IsNot Nothing Then
                Return m_Events.ShouldSaveEntities
            End If

            Return False
        End Get
    End Property

    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()

        If m_Events IsNot Nothing Then
            m_Events.CancelSaveEntities()
        End If
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()

        If m_Events IsNot Nothing Then
            m_Events.EndSaveEntities()
        End If
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()

        If m_Events IsNot Nothing Then
            m_Events.EndLoadEntities()
        End If
    End Sub

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return Schedule.SCHEDULE_DATABASE_TABLE
        End Get
    End Property

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder As SqlBuilder = MyBase.GetSaveBuilder()
        ' ScheduleID is the only column flagged as the primary key of the Schedule table.
        builder.AddColumn(ScheduleIDDescriptor, Me.ScheduleID).IsPrimaryKeyColumn = True
        builder.AddColumn(NameDescriptor, Me.Name)
        builder.AddColumn(ScheduleTypeDescriptor, Me.ScheduleType)
        Return builder.GetSelf
    End Function

    Protected Shared Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of Schedule)
        Dim builder As SqlLoadBuilderWithContext(Of Schedule) = BusinessEntityBaseWithSavePattern.GetLoadBuilder(Of Schedule)()
        builder.DatabaseTable = Schedule.SCHEDULE_DATABASE_TABLE
        ' Each row's ScheduleID is written into the data key. The ScheduleID getter then sees an
        ' initialised key and returns that value instead of a new Guid.
        builder.GetAndSetEntityFactory(Of Guid)(Function() New Schedule, False).AddDataKeyElement(ScheduleIDDescriptor, Sub(x, valueFromDatabase) x.Element1 = valueFromDatabase)

        ' These setters write the private fields directly, bypassing the Name setter's trimming,
        ' validation and change notification.
        builder.AddColumn(Of String, Schedule)(NameDescriptor, Sub(x, valueFromDatabase) x.m_Name = valueFromDatabase)
        ' The type is stored as an Int column and converted back to the enum with CType.
        builder.AddColumn(Of Integer, Schedule)(ScheduleTypeDescriptor, Sub(x, valueFromDatabase) x.m_ScheduleType = CType(valueFromDatabase, ScheduleTypeEnum))

        Return builder.GetSelf
    End Function

    Public Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of Schedule)
        Return Schedule.GetLoadBuilder().Load(sqlConn, sqlTrans)
    End Function

    Public Shared Function Load(scheduleType As ScheduleTypeEnum, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of Schedule)
        Dim builder As SqlLoadBuilderWithContext(Of Schedule) = Schedule.GetLoadBuilder()
        builder.WhereBuilder.Where(ScheduleTypeDescriptor, Op.Equals, scheduleType)
        Return builder.Load(sqlConn, sqlTrans)
    End Function

    Public Shared Function Load(scheduleID As Guid, sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Schedule
        Dim builder As SqlLoadBuilderWithContext(Of Schedule) = Schedule.GetLoadBuilder()
        builder.WhereBuilder.Where(ScheduleIDDescriptor, Op.Equals, scheduleID)
        ' First() throws InvalidOperationException when no row has this ID.
        Return builder.Load(sqlConn, sqlTrans).First()
    End Function

    Public Sub EnsureScheduleEventsAreLateLoaded(Optional sqlConn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        ' The loader passes this schedule and the optional connection and transaction to
        ' ScheduleEvent.LoadSchedulesEvents, and new ScheduledEventCollection instances are
        ' created bound to Me.
        LoadCollection(Of ScheduleEvent, ScheduledEventCollection)(Function(sqlcon, sqltran, token) ScheduleEvent.LoadSchedulesEvents(Me, sqlcon, sqltran), m_Events, Function() New ScheduledEventCollection(Me),
                                                              EventsDescriptor, Connectivity.OnSiteService, sqlConn, sqlTrans)
    End Sub
#End Region
#Region "Overridden Serialization"
    Protected Overrides Function SaveDeletedEntity(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim returnValue As Integer = 0

        ' Deletion forces the events to load, so that every stored event is deleted, not just
        ' those already in memory.
        EnsureScheduleEventsAreLateLoaded(sqlConn, sqlTrans)
        ' The events are copied into a separate collection and removed there, so
        ' SaveDeletedEntities works on that copy rather than on Events itself.
        Dim tempEventCollection As BusinessEntityCollection(Of ScheduleEvent) = New BusinessEntityCollection(Of ScheduleEvent)
        tempEventCollection.AddRange(Me.Events)
        tempEventCollection.RemoveAll()

        ' Events are deleted before the schedule's own row, and the two counts are added together.
        returnValue += SaveDeletedEntities(tempEventCollection, sqlConn, sqlTrans)
        returnValue += MyBase.SaveDeletedEntity(sqlConn, sqlTrans)

        Return returnValue
    End Function

    Protected Overrides Function SaveDependencies(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim changesSaved As Integer = MyBase.SaveDependencies(sqlConn, sqlTrans)

        ' Unloaded events are skipped, so they cannot have unsaved changes.
        If m_Events IsNot Nothing Then changesSaved += SaveEntities(Me.Events, sqlConn, sqlTrans)

        Return changesSaved
    End Function
#End Region
#Region "Validation"
    Public Overrides ReadOnly Property HasErrors As Boolean
        Get
            If MyBase.HasErrors Then
                Return True
            ElseIf m_Events IsNot Nothing AndAlso m_Events.HasErrors Then
                Return True
            End If

            Return False
        End Get
    End Property

    Public Overrides Sub Validate()
        MyBase.Validate()
        ValidateStringProperty(NameDescriptor, Me.Name)

        If m_Events IsNot Nothing Then
            m_Events.Validate()
        End If

        ' OnEntityChanged is raised after the name and the loaded events have been validated.
        OnEntityChanged()
    End Sub
#End Region

End Class
