' Persists per-instance processor state in the InstanceProcessorState table. It adds the owning
' Instance and the host machine name to the columns that the base state class already handles.
' Shared descriptors tie these two properties to their columns: the setters raise change
' notifications through them, GetSaveBuilder writes them on update, and Load reads them back. Load
' turns each stored Guid back into an Instance through a lookup dictionary. Load first checks that
' the table exists and returns Nothing if it does not, so callers must handle a missing list as
' well as an empty one.
Imports FenvoRix.Foundation

Public Class InstanceServiceIterationProcessorState
    Inherits CsServiceIterationProcessorState

    Private m_Instance As Instance
    Private m_HostMachineName As String

    Public Const INSTANCE_PROCESSOR_STATE_DATABASE_TABLE As String = "InstanceProcessorState"

    ''' <summary>
    ''' Built once from the property lambdas, these descriptors are passed to OnPropertyChanged, the
    ''' save builder and the load builder, so change tracking and column mapping rest on one
    ''' definition.
    ''' </summary>
    Public Shared ReadOnly InstanceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of InstanceServiceIterationProcessorState, Instance)(Function(ts) ts.Instance)
    Public Shared ReadOnly HostMachineNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of InstanceServiceIterationProcessorState, String)(Function(ts) ts.HostMachineName)


    ''' <summary>
    ''' Stored as the Instance's Guid in column InstanceID, not as the object; Load turns the Guid
    ''' back into an Instance.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="InstanceID")>
    Public Property Instance As Instance
        Get
            Return Me.m_Instance
        End Get
        Set(value As Instance)
            Me.m_Instance = value
            ' Raises the change notification on every assignment, with no equality check.
            Me.OnPropertyChanged(InstanceServiceIterationProcessorState.InstanceDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.IsNotChildProperty)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=250)>
    Public Property HostMachineName As String
        Get
            Return Me.m_HostMachineName
        End Get
        Set(value As String)
            ' String.Equals here is ordinal and case-sensitive, so "HOST" replacing "host" counts
            ' as a change, while Nothing replacing Nothing raises nothing.
            If Not String.Equals(value, Me.m_HostMachineName) Then
                Me.m_HostMachineName = value
                Me.OnPropertyChanged(InstanceServiceIterationProcessorState.HostMachineNameDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.IsNotChildProperty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns False rather than throwing when no Instance is attached.
    ''' </summary>
    Public Function DoesInstanceCodeMatch(instanceCodeToCheck As String) As Boolean
        If Instance Is Nothing Then
            Return False
        End If

        Return Instance.DoesInstanceCodeMatch(instanceCodeToCheck)
    End Function

    ''' <summary>
    ''' Goes through the property setter, so a notification is raised only when the local machine
    ''' name differs from the stored one.
    ''' </summary>
    Public Overrides Sub UpdateHostMachineNameIfSupported()
        HostMachineName = GetHostMachineName()
    End Sub

    Public Shared Function GetHostMachineName() As String
        Return My.Computer.Name
    End Function

#Region " Database layer related functions "
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return INSTANCE_PROCESSOR_STATE_DATABASE_TABLE
        End Get
    End Property

    ''' <summary>
    ''' Starts from the base builder's columns, points the query at this table and registers a
    ''' factory that creates one state per row, keyed on the integer ID column.
    ''' </summary>
    Protected Shared Shadows Function GetLoadBuilder() As SqlLoadBuilderWithContext(Of InstanceServiceIterationProcessorState)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of InstanceServiceIterationProcessorState) = CsServiceIterationProcessorState.GetLoadBuilder(Of InstanceServiceIterationProcessorState)()
        loadBuilder.DatabaseTable = INSTANCE_PROCESSOR_STATE_DATABASE_TABLE

        Dim entityFactory As LoadBuilderEntityFactory(Of DataKey(Of Integer), InstanceServiceIterationProcessorState) = loadBuilder.GetAndSetEntityFactory(Of Integer)(Function() New InstanceServiceIterationProcessorState(), True)
        entityFactory.UseDataContext = True
        entityFactory.AddDataKeyElement(Of Integer)(CsServiceIterationProcessorState.IDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

        Return loadBuilder.GetSelf()
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        ' Only rows that already exist can be saved; a new state raises NotSupportedException
        ' before any SQL is built.
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.IsNew Then
            Throw New NotSupportedException("Creating ThreadStates in BusinessCraft Gateway is not supported.")
        End If

        Dim sqlBuilder As SqlBuilder = MyBase.GetSaveBuilder()
        ' Requires Instance to be set, because its InstanceID is read directly.
        sqlBuilder.AddColumn(InstanceDescriptor, Me.Instance.InstanceID)
        sqlBuilder.AddColumn(HostMachineNameDescriptor, Me.HostMachineName)
        Return sqlBuilder.GetSelf()
    End Function

    Public Shared Function Load(sqlConn As Data.SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing, Optional instanceByIDDict As IDictionary(Of Guid, Instance) = Nothing) As List(Of InstanceServiceIterationProcessorState)
        ' OBJECT_ID with type 'U' returns NULL, read back as DBNull, when no user table of that
        ' name exists in dbo.
        Using sqlcmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT OBJECT_ID(N'[dbo].[" & INSTANCE_PROCESSOR_STATE_DATABASE_TABLE & "]', 'U')", sqlConn, sqlTrans)
            Dim objExist As Object = sqlcmd.ExecuteScalar()
            If objExist Is DBNull.Value Then
                ' No table that has our state
                Return Nothing
            End If
        End Using

        ' With no lookup supplied, every Instance is loaded once and keyed by InstanceID;
        ' ToDictionary throws if two instances share an ID.
        If instanceByIDDict Is Nothing Then
            instanceByIDDict = OnSiteService.BusinessEntities.Instance.Load(sqlConn, sqlTrans).ToDictionary(Function(i) i.InstanceID)
        End If

        Dim loadBuilder As SqlLoadBuilderWithContext(Of InstanceServiceIterationProcessorState) = GetLoadBuilder()
        Dim entityFactory As LoadBuilderEntityFactory(Of DataKey(Of Integer), InstanceServiceIterationProcessorState) = loadBuilder.GetAndSetEntityFactory(Of Integer)(Function() New InstanceServiceIterationProcessorState(), True)
        entityFactory.UseDataContext = True
        entityFactory.AddDataKeyElement(Of Integer)(CsServiceIterationProcessorState.IDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)
        ' Backing fields are set directly, so loading raises no change notifications; the
        ' dictionary indexer throws KeyNotFoundException if a row names an InstanceID absent from
        ' the lookup.
        loadBuilder.AddColumn(Of Guid, InstanceServiceIterationProcessorState)(InstanceDescriptor, Sub(ts, valueFromDatabase) ts.m_Instance = instanceByIDDict(valueFromDatabase))
        loadBuilder.AddColumn(Of String, InstanceServiceIterationProcessorState)(HostMachineNameDescriptor, Sub(c, valueFromDatabase) c.m_HostMachineName = valueFromDatabase)

        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function


    Public Overrides Sub Reload()
        ' Opens its own connection from the processor's shared factory, with no transaction, and
        ' disposes it when the Using block ends.
        Using sqlConn As SqlClient.SqlConnection = CsServiceIterationProcessor.GetSqlConnectionFunction.Invoke()
            sqlConn.Open()
            Load(sqlConn, Nothing, Nothing)
        End Using
    End Sub
#End Region

End Class
