' Stand-in for FenvoRix.Foundation (the maker's framework, not to be had here): the entity
' bases, property descriptors, data keys, persistence state and entity collections, written
' from their callers in the OnSite Service business entities. Called members only.
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Threading

Public Interface IPersistenceState
    Enum PersistenceStateEnum
        IsNew = 0
        Unchanged = 1
        Changed = 2
        Deleted = 3
    End Enum
    ReadOnly Property PersistenceState As PersistenceStateEnum
End Interface

''' <summary>
''' Describes one entity property: its database column, SQL type and validation rules. It is
''' also the attribute that carries those settings on the property itself.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class BusinessEntityPropertyDescriptor
    Inherits Attribute

    Private m_DatabaseColumnName As String

    Public Sub New()
    End Sub

    Public Sub New(sqlType As SqlDbType)
        Me.SqlType = sqlType
    End Sub

    Public Sub New(databaseColumnName As String, sqlType As SqlDbType)
        Me.New(sqlType)
        m_DatabaseColumnName = databaseColumnName
        Name = databaseColumnName
    End Sub

    Public Property SqlType As SqlDbType = SqlDbType.Variant
    Public Property IsNullable As Boolean = True
    Public Property MaxLength As Integer
    Public Property MinInteger As Integer = Integer.MinValue
    Public Property Name As String
    Public Property Type As Type
    Public Property EntityType As Type

    ''' <summary>The column defaults to the property name.</summary>
    Public Property DatabaseColumnName As String
        Get
            Return If(m_DatabaseColumnName, Name)
        End Get
        Set(value As String)
            m_DatabaseColumnName = value
        End Set
    End Property

    Public ReadOnly Property FriendlyName As String
        Get
            Return If(Name, "").ToSpaceSeperatedPascalCaseString()
        End Get
    End Property

    Public Shared Function GetPropertyDescriptor(Of TEntity, TProperty)(expr As Expression(Of Func(Of TEntity, TProperty))) As BusinessEntityPropertyDescriptor
        Dim body As Expression = expr.Body
        If TypeOf body Is UnaryExpression Then body = DirectCast(body, UnaryExpression).Operand
        Dim prop = DirectCast(DirectCast(body, MemberExpression).Member, PropertyInfo)
        Dim attribute = prop.GetCustomAttribute(Of BusinessEntityPropertyDescriptor)(True)
        Dim result As New BusinessEntityPropertyDescriptor With {.Name = prop.Name, .Type = prop.PropertyType, .EntityType = GetType(TEntity)}
        If attribute IsNot Nothing Then
            result.SqlType = attribute.SqlType
            result.IsNullable = attribute.IsNullable
            result.MaxLength = attribute.MaxLength
            result.MinInteger = attribute.MinInteger
            result.m_DatabaseColumnName = attribute.m_DatabaseColumnName
        End If
        Return result
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

''' <summary>
''' The identity of a loaded or saved entity. Elements are the key column values in order.
''' </summary>
Public MustInherit Class DataKey
    Public Function GetNewElement(Of TValue As Structure)(descriptor As BusinessEntityPropertyDescriptor, value As TValue) As TValue?
        Return value
    End Function

    Public MustOverride Function GetValues() As Object()

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, DataKey)
        Return other IsNot Nothing AndAlso GetValues().SequenceEqual(other.GetValues())
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return GetValues().Aggregate(17, Function(h, v) h * 31 + If(v Is Nothing, 0, v.GetHashCode()))
    End Function
End Class

Public Class DataKey(Of T As Structure)
    Inherits DataKey
    Public Property Element1 As T?

    Public Overrides Function GetValues() As Object()
        Return {Element1}
    End Function
End Class

Public Class DataKey(Of T1 As Structure, T2 As Structure)
    Inherits DataKey(Of T1)
    Public Property Element2 As T2?

    Public Overrides Function GetValues() As Object()
        Return {Element1, Element2}
    End Function
End Class

Public MustInherit Class PermissionRetriever
End Class

Public Class PermissionAssister
End Class

Public Class PropertyPermissionAssister
    Inherits PermissionAssister
End Class

''' <summary>Names the permission that each kind of change to an entity needs.</summary>
Public MustInherit Class PermissionRetriever(Of T)
    Inherits PermissionRetriever
    Protected MustOverride Function GetSetPermissionId(businessEntity As T, permissionAssister As PropertyPermissionAssister) As String
    Protected MustOverride Function GetCreatePermissionId(businessEntity As T, permissionAssister As PermissionAssister) As String
    Protected MustOverride Function GetDeletePermissionId(businessEntity As T, permissionAssister As PermissionAssister) As String
    Protected MustOverride Function GetEditPermissionId(businessEntity As T, permissionAssister As PermissionAssister) As String
    Protected MustOverride Function GetAddReferencePermissionId(businessEntity As T, permissionAssister As PermissionAssister) As String
    Protected MustOverride Function GetRemoveFromListPermissionId(businessEntity As T, permissionAssister As PermissionAssister) As String
    Protected MustOverride Function GetAddToListPermissionId(businessEntity As T, permissionAssister As PermissionAssister) As String
End Class

''' <summary>
''' Root of every entity: change notification, validation errors, data key and persistence state.
''' </summary>
Public MustInherit Class BusinessEntityBase
    Implements IPersistenceState, ComponentModel.INotifyPropertyChanged

    Public Class BusinessEntityBaseOptions
        Public Overridable Sub InvalidatePersistedData()
        End Sub
    End Class

    Public Enum IsPropertyUsedIntentEnum
        Load
        Save
        Display
    End Enum

    Public Enum PropertyChangeBehaviourEnum
        Normal
        IsNotChildProperty
        CascadeToDependentProperties
    End Enum

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Public Event EntityChanged As EventHandler

    Private m_DataKey As DataKey
    Private m_PersistenceState As IPersistenceState.PersistenceStateEnum = IPersistenceState.PersistenceStateEnum.IsNew
    Private ReadOnly m_Errors As New Dictionary(Of BusinessEntityPropertyDescriptor, String)
    Friend m_IsLoading As Boolean

    Public ReadOnly Property PersistenceState As IPersistenceState.PersistenceStateEnum Implements IPersistenceState.PersistenceState
        Get
            Return m_PersistenceState
        End Get
    End Property

    Friend Sub SetPersistenceState(state As IPersistenceState.PersistenceStateEnum)
        m_PersistenceState = state
    End Sub

    Protected Overridable ReadOnly Property DatabaseTableName As String
        Get
            Return Nothing
        End Get
    End Property

    Friend ReadOnly Property TableName As String
        Get
            Return DatabaseTableName
        End Get
    End Property

    Protected Overridable Function GetNewDataKey() As DataKey
        Return Nothing
    End Function

    Friend Function CreateNewDataKey() As DataKey
        Return GetNewDataKey()
    End Function

    Protected Overridable Function GetNewPermissionRetriever() As PermissionRetriever
        Return Nothing
    End Function

    Protected Function IsDataKeyInitialised() As Boolean
        Return m_DataKey IsNot Nothing
    End Function

    Protected Function GetDataKey(Of T As Structure)() As DataKey(Of T)
        Return DirectCast(m_DataKey, DataKey(Of T))
    End Function

    Friend Property DataKeyValue As DataKey
        Get
            Return m_DataKey
        End Get
        Set(value As DataKey)
            m_DataKey = value
        End Set
    End Property

    ''' <summary>
    ''' A change to a loaded entity marks it changed; loading itself changes nothing.
    ''' </summary>
    Protected Sub OnPropertyChanged(descriptor As BusinessEntityPropertyDescriptor, Optional behaviour As PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.Normal)
        If m_IsLoading Then Return
        If m_PersistenceState = IPersistenceState.PersistenceStateEnum.Unchanged Then m_PersistenceState = IPersistenceState.PersistenceStateEnum.Changed
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(descriptor.Name))
    End Sub

    Private ReadOnly m_Values As New Dictionary(Of BusinessEntityPropertyDescriptor, Object)

    ''' <summary>A value kept by descriptor, for entities whose properties share one store.</summary>
    Friend Function GetValue(Of TValue)(descriptor As BusinessEntityPropertyDescriptor) As TValue
        Dim value As Object = Nothing
        Return If(m_Values.TryGetValue(descriptor, value), CType(value, TValue), Nothing)
    End Function

    Friend Sub SetValue(descriptor As BusinessEntityPropertyDescriptor, value As Object)
        Dim current As Object = Nothing
        m_Values.TryGetValue(descriptor, current)
        If Object.Equals(current, value) Then Return
        m_Values(descriptor) = value
        OnPropertyChanged(descriptor)
    End Sub

    Protected Sub OnEntityChanged()
        RaiseEvent EntityChanged(Me, EventArgs.Empty)
    End Sub

#Region "Validation"
    Protected Sub ValidateStringProperty(descriptor As BusinessEntityPropertyDescriptor, value As String)
        If Not descriptor.IsNullable AndAlso String.IsNullOrWhiteSpace(value) Then
            SetError(descriptor, descriptor.FriendlyName & " is required.")
        ElseIf descriptor.MaxLength > 0 AndAlso value IsNot Nothing AndAlso value.Length > descriptor.MaxLength Then
            SetError(descriptor, $"{descriptor.FriendlyName} must be at most {descriptor.MaxLength} characters long.")
        Else
            SetError(descriptor, Nothing)
        End If
    End Sub

    Protected Sub ValidateIntegerProperty(descriptor As BusinessEntityPropertyDescriptor, value As Integer)
        If value < descriptor.MinInteger Then
            SetError(descriptor, $"{descriptor.FriendlyName} must be at least {descriptor.MinInteger}.")
        Else
            SetError(descriptor, Nothing)
        End If
    End Sub

    Protected Sub ValidateMultipleEmailProperty(descriptor As BusinessEntityPropertyDescriptor, value As String, separator As Char)
        If String.IsNullOrWhiteSpace(value) Then
            ValidateStringProperty(descriptor, value)
        ElseIf Not value.IsValidEmailAddress(separator) Then
            SetError(descriptor, $"{descriptor.FriendlyName} holds an invalid email address.")
        Else
            ValidateStringProperty(descriptor, value)
        End If
    End Sub

    Protected Function HasError(descriptor As BusinessEntityPropertyDescriptor) As Boolean
        Return m_Errors.ContainsKey(descriptor)
    End Function

    ''' <summary>Nothing clears the property's error.</summary>
    Protected Sub SetError(descriptor As BusinessEntityPropertyDescriptor, message As String)
        If String.IsNullOrEmpty(message) Then m_Errors.Remove(descriptor) Else m_Errors(descriptor) = message
    End Sub

    Public Overridable ReadOnly Property HasErrors As Boolean
        Get
            Return m_Errors.Count > 0
        End Get
    End Property

    Public Overridable Sub Validate()
    End Sub
#End Region

    Protected Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
        Return True
    End Function
End Class

''' <summary>
''' The save pattern: antecedences, the entity's own row, then dependencies; End/CancelSaveEntity
''' accept or keep the state afterwards.
''' </summary>
Public Class BusinessEntityBaseWithSavePattern
    Inherits BusinessEntityBase

    Public Shared Function GetLoadBuilder(Of T As BusinessEntityBase)() As SqlLoadBuilderWithContext(Of T)
        Return New SqlLoadBuilderWithContext(Of T)()
    End Function

    Public Shared Function GetLoadBuilder(Of T As BusinessEntityBase)(queryTimeout As Integer) As SqlLoadBuilderWithContext(Of T)
        Return New SqlLoadBuilderWithContext(Of T)() With {.QueryTimeout = queryTimeout}
    End Function

    Protected Overridable Function GetSaveBuilder() As SqlBuilder
        Return New SqlBuilder(DatabaseTableName)
    End Function

    Public Overridable ReadOnly Property ShouldSaveEntity As Boolean
        Get
            Return PersistenceState <> IPersistenceState.PersistenceStateEnum.Unchanged
        End Get
    End Property

    ''' <summary>
    ''' Writes antecedences, then the entity's own row (insert when new, update when changed, delete
    ''' when removed from its collection), then dependencies. EndSaveEntity accepts the new state.
    ''' </summary>
    Public Function SaveEntity(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        If PersistenceState = IPersistenceState.PersistenceStateEnum.Deleted Then Return SaveDeletedEntity(sqlConn, sqlTrans)
        Dim count = SaveAntecedences(sqlConn, sqlTrans)
        If PersistenceState <> IPersistenceState.PersistenceStateEnum.Unchanged Then count += GetSaveBuilder().Save(PersistenceState = IPersistenceState.PersistenceStateEnum.IsNew, sqlConn, sqlTrans)
        Return count + SaveDependencies(sqlConn, sqlTrans)
    End Function

    Protected Overridable Function SaveAntecedences(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Integer
        Return 0
    End Function

    Protected Overridable Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Return 0
    End Function

    Protected Overridable Function SaveDeletedEntity(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Return SaveDeleted(sqlConn, sqlTrans)
    End Function

    Protected Overridable Function SaveDeleted(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Return GetSaveBuilder().Delete(sqlConn, sqlTrans)
    End Function

    Friend Function SaveDeletedEntityInternal(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Return SaveDeletedEntity(sqlConn, sqlTrans)
    End Function

    Public Sub EndSaveEntity()
        EndSaveEntityInternal()
    End Sub

    Public Sub CancelSaveEntity()
        CancelSaveEntityInternal()
    End Sub

    Public Sub EndLoadEntity()
        EndLoadEntityInternal()
    End Sub

    Protected Overridable Sub EndSaveEntityInternal()
        If PersistenceState <> IPersistenceState.PersistenceStateEnum.Deleted Then
            If DataKeyValue Is Nothing Then DataKeyValue = CreateNewDataKey()
            SetPersistenceState(IPersistenceState.PersistenceStateEnum.Unchanged)
        End If
    End Sub

    Protected Overridable Sub CancelSaveEntityInternal()
    End Sub

    Protected Overridable Sub EndLoadEntityInternal()
        m_IsLoading = False
        SetPersistenceState(IPersistenceState.PersistenceStateEnum.Unchanged)
    End Sub

    Protected Function SaveEntities(Of T As BusinessEntityBaseWithSavePattern)(collection As BusinessEntityCollection(Of T), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Return SaveDeletedEntities(collection, sqlConn, sqlTrans) + collection.Where(Function(e) e.ShouldSaveEntity).Sum(Function(e) e.SaveEntity(sqlConn, sqlTrans))
    End Function

    ''' <summary>Deletes the rows of the items removed from the collection.</summary>
    Public Shared Function SaveDeletedEntities(Of T As BusinessEntityBaseWithSavePattern)(collection As BusinessEntityCollection(Of T), sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        Return collection.DeleteBucket.Sum(Function(e) e.SaveDeletedEntityInternal(sqlConn, sqlTrans))
    End Function

    ''' <summary>
    ''' Fills the collection once: a new owner gets an empty one from the factory, a loaded owner
    ''' loads its items over the connection given, or one opened from the connectivity.
    ''' </summary>
    Protected Sub LoadCollection(Of TItem As BusinessEntityBaseWithSavePattern, TCollection As BusinessEntityCollection(Of TItem))(
            loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, List(Of TItem)),
            ByRef collection As TCollection, factory As Func(Of TCollection),
            descriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection,
            sqlConn As SqlConnection, sqlTrans As SqlTransaction)
        If collection IsNot Nothing Then Return
        Dim result = factory()
        If PersistenceState <> IPersistenceState.PersistenceStateEnum.IsNew Then
            Dim items = LateLoadHelper.RunLoad(loader, connectivity, sqlConn, sqlTrans, CancellationToken.None)
            result.AddFromDatabase(items)
        End If
        collection = result
    End Sub
End Class

''' <summary>Loads a referenced entity on first use, or creates it for a new owner.</summary>
Public NotInheritable Class LateLoadHelper
    Private Sub New()
    End Sub

    Public Shared Sub EnsureObjectIsLateLoaded(Of T As Class)(owner As BusinessEntityBase,
            loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, T), ByRef target As T,
            descriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection,
            sqlConn As SqlConnection, sqlTrans As SqlTransaction, cancellationToken As CancellationToken, factory As Func(Of T))
        If target IsNot Nothing Then Return
        If owner.PersistenceState = IPersistenceState.PersistenceStateEnum.IsNew Then
            target = factory()
        Else
            target = RunLoad(loader, connectivity, sqlConn, sqlTrans, cancellationToken)
        End If
    End Sub

    Friend Shared Function RunLoad(Of T)(loader As Func(Of SqlConnection, SqlTransaction, CancellationToken, T), connectivity As ConnectivitySqlConnection,
                                         sqlConn As SqlConnection, sqlTrans As SqlTransaction, cancellationToken As CancellationToken) As T
        If sqlConn IsNot Nothing Then Return loader(sqlConn, sqlTrans, cancellationToken)
        Using newConn = connectivity.GetSqlConnection()
            newConn.Open()
            Return loader(newConn, Nothing, cancellationToken)
        End Using
    End Function
End Class

''' <summary>
''' Entities owned by another entity. Removing a saved item marks it deleted and keeps it in the
''' delete bucket until the save ends.
''' </summary>
Public Class BusinessEntityCollection(Of T As BusinessEntityBaseWithSavePattern)
    Inherits ComponentModel.BindingList(Of T)

    Private ReadOnly m_DeleteBucket As New List(Of T)

    Public ReadOnly Property DeleteBucket As IEnumerable(Of T)
        Get
            Return m_DeleteBucket
        End Get
    End Property

    Public Sub AddRange(items As IEnumerable(Of T))
        For Each entity In items.ToList()
            Add(entity)
        Next
    End Sub

    Friend Sub AddFromDatabase(items As IEnumerable(Of T))
        Dim raise = RaiseListChangedEvents
        RaiseListChangedEvents = False
        AddRange(items)
        RaiseListChangedEvents = raise
    End Sub

    Public Sub RemoveAll()
        While Count > 0
            RemoveAt(Count - 1)
        End While
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Dim item = Me.Item(index)
        If item.PersistenceState <> IPersistenceState.PersistenceStateEnum.IsNew Then
            item.SetPersistenceState(IPersistenceState.PersistenceStateEnum.Deleted)
            m_DeleteBucket.Add(item)
        End If
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub ClearItems()
        RemoveAll()
    End Sub

    Public Function ShouldSaveEntities() As Boolean
        Return m_DeleteBucket.Count > 0 OrElse Me.Any(Function(e) e.ShouldSaveEntity)
    End Function

    Public Sub CancelSaveEntities()
        ForEach(Sub(e) e.CancelSaveEntity())
    End Sub

    Public Sub EndSaveEntities()
        ForEach(Sub(e) e.EndSaveEntity())
        m_DeleteBucket.Clear()
    End Sub

    Public Sub EndLoadEntities()
        ForEach(Sub(e) e.EndLoadEntity())
        m_DeleteBucket.Clear()
    End Sub

    Public ReadOnly Property HasErrors As Boolean
        Get
            Return Me.Any(Function(e) e.HasErrors)
        End Get
    End Property

    Public Sub Validate()
        ForEach(Sub(e) e.Validate())
    End Sub

    Private Sub ForEach(action As Action(Of T))
        For Each entity In Me.ToList()
            action(entity)
        Next
    End Sub
End Class

''' <summary>
''' Links from an entity to entities that it does not own. Added and removed links wait in the
''' insert and delete buckets until the save ends.
''' </summary>
Public Class BusinessEntityReferenceCollection(Of T As Class)
    Inherits ObjectModel.Collection(Of T)

    Private ReadOnly m_InsertBucket As New List(Of T)
    Private ReadOnly m_DeleteBucket As New List(Of T)
    Private m_AddingFromDatabase As Boolean

    Public ReadOnly Property InsertBucket As IEnumerable(Of T)
        Get
            Return m_InsertBucket.ToList()
        End Get
    End Property

    Public ReadOnly Property DeleteBucket As IEnumerable(Of T)
        Get
            Return m_DeleteBucket.ToList()
        End Get
    End Property

    Public Sub AddFromDataBase(item As T)
        m_AddingFromDatabase = True
        Try
            Add(item)
        Finally
            m_AddingFromDatabase = False
        End Try
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As T)
        MyBase.InsertItem(index, item)
        If m_AddingFromDatabase Then Return
        If Not m_DeleteBucket.Remove(item) Then m_InsertBucket.Add(item)
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Dim item = Me.Item(index)
        MyBase.RemoveItem(index)
        If Not m_InsertBucket.Remove(item) Then m_DeleteBucket.Add(item)
    End Sub

    Protected Overrides Sub ClearItems()
        While Count > 0
            RemoveItem(Count - 1)
        End While
    End Sub

    Public Function ShouldSaveEntities() As Boolean
        Return m_InsertBucket.Count > 0 OrElse m_DeleteBucket.Count > 0
    End Function

    Public Sub CancelSaveEntities()
    End Sub

    Public Sub EndSaveEntities()
        m_InsertBucket.Clear()
        m_DeleteBucket.Clear()
    End Sub

    Public Sub EndLoadEntities()
        EndSaveEntities()
    End Sub
End Class

''' <summary>Inserts and deletes rows of a link table between two entities.</summary>
Public Module DataHelperModule
    Public Function SaveCreatedReference(table As String, ownerColumn As String, ownerID As Guid, referenceColumn As String, referenceID As Guid,
                                         sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Return SqlHelper.Execute($"INSERT INTO [{table}] ([{ownerColumn}], [{referenceColumn}]) VALUES (@p0, @p1)", sqlConn, sqlTrans, New Object() {ownerID, referenceID})
    End Function

    Public Function SaveDeletedReference(table As String, ownerColumn As String, ownerID As Guid, referenceColumn As String, referenceID As Guid,
                                         sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Return SqlHelper.Execute($"DELETE FROM [{table}] WHERE [{ownerColumn}] = @p0 AND [{referenceColumn}] = @p1", sqlConn, sqlTrans, New Object() {ownerID, referenceID})
    End Function
End Module
