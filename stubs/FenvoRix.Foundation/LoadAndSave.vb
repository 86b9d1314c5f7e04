' Stand-in for FenvoRix.Foundation (the maker's framework, not to be had here): the save
' builder and the load builder with its entity factories and where clause. Called members only.
Imports System.Data.SqlClient

Public Enum Op
    [Equals]
    NotEqual
    LessThan
    GreaterThan
End Enum

Public Enum NullOp
    IsNull
    IsNotNull
End Enum

''' <summary>One column of a save: its descriptor, value and how it is written.</summary>
Public Class SqlBuilderColumn
    Public Property Descriptor As BusinessEntityPropertyDescriptor
    Public Property Value As Object
    Public Property IsPrimaryKeyColumn As Boolean
    Public Property SaveDateTimeMinValueAsNull As Boolean
    Public Property IsUtcDate As Boolean
End Class

''' <summary>The columns of an entity's row, from which the save writes it.</summary>
Public Class SqlBuilder
    Public Sub New(tableName As String)
        Me.TableName = tableName
    End Sub

    Public Property TableName As String
    Public ReadOnly Property Columns As New List(Of SqlBuilderColumn)

    Public Function AddColumn(descriptor As BusinessEntityPropertyDescriptor, value As Object) As SqlBuilderColumn
        Dim column As New SqlBuilderColumn With {.Descriptor = descriptor, .Value = value}
        Columns.Add(column)
        Return column
    End Function
    ''' <summary>The value as it is stored: NULL for Nothing, enums as numbers, local dates as UTC.</summary>
    Friend Shared Function ToDatabaseValue(value As Object, isUtcDate As Boolean) As Object
        If value Is Nothing Then Return DBNull.Value
        If TypeOf value Is [Enum] Then Return Convert.ToInt32(value)
        If isUtcDate AndAlso TypeOf value Is Date Then Return DirectCast(value, Date).ToUniversalTime()
        Return value
    End Function

    Friend Shared Function SqlOperator(op As Op) As String
        Select Case op
            Case Op.NotEqual : Return "<>"
            Case Op.LessThan : Return "<"
            Case Op.GreaterThan : Return ">"
            Case Else : Return "="
        End Select
    End Function

    Private Function GetValue(column As SqlBuilderColumn) As Object
        If column.SaveDateTimeMinValueAsNull AndAlso TypeOf column.Value Is Date AndAlso DirectCast(column.Value, Date) = Date.MinValue Then Return DBNull.Value
        Return ToDatabaseValue(column.Value, column.IsUtcDate)
    End Function

    ''' <summary>Inserts the row of a new entity, or updates a saved one by its primary key.</summary>
    Friend Function Save(isNew As Boolean, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Dim parameters As New List(Of Object)
        Dim parameter = Function(c As SqlBuilderColumn)
                            parameters.Add(GetValue(c))
                            Return "@p" & (parameters.Count - 1)
                        End Function
        Dim sql As String
        If isNew Then
            sql = $"INSERT INTO [dbo].[{TableName}] ({String.Join(", ", Columns.Select(AddressOf ColumnName))}) VALUES ({String.Join(", ", Columns.Select(parameter))})"
        Else
            Dim values = Columns.Where(Function(c) Not c.IsPrimaryKeyColumn).ToList()
            If values.Count = 0 Then Return 0
            sql = $"UPDATE [dbo].[{TableName}] SET {String.Join(", ", values.Select(Function(c) ColumnName(c) & " = " & parameter(c)))} WHERE {KeyCondition(parameter)}"
        End If
        Return SqlHelper.Execute(sql, sqlConn, sqlTrans, parameters)
    End Function

    ''' <summary>Deletes the entity's row by its primary key.</summary>
    Friend Function Delete(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Dim parameters As New List(Of Object)
        Dim sql = $"DELETE FROM [dbo].[{TableName}] WHERE " & KeyCondition(Function(c)
                                                                               parameters.Add(GetValue(c))
                                                                               Return "@p" & (parameters.Count - 1)
                                                                           End Function)
        Return SqlHelper.Execute(sql, sqlConn, sqlTrans, parameters)
    End Function

    Private Shared Function ColumnName(column As SqlBuilderColumn) As String
        Return $"[{column.Descriptor.DatabaseColumnName}]"
    End Function

    Private Function KeyCondition(parameter As Func(Of SqlBuilderColumn, String)) As String
        Dim keys = Columns.Where(Function(c) c.IsPrimaryKeyColumn).ToList()
        If keys.Count = 0 Then Throw New InvalidOperationException($"The save builder of {TableName} has no primary key column.")
        Return String.Join(" AND ", keys.Select(Function(c) ColumnName(c) & " = " & parameter(c)))
    End Function


    ''' <summary>The local time given is stored as UTC.</summary>
    Public Function AddUtcDateColumn(descriptor As BusinessEntityPropertyDescriptor, value As Date?) As SqlBuilderColumn
        Dim column = AddColumn(descriptor, If(value.HasValue, CObj(value.Value), Nothing))
        column.IsUtcDate = True
        Return column
    End Function
End Class

''' <summary>The conditions of a load, joined with AND.</summary>
Public Class WhereBuilder
    Public ReadOnly Property Conditions As New List(Of Tuple(Of BusinessEntityPropertyDescriptor, Op, Object))

    Public Function Where(descriptor As BusinessEntityPropertyDescriptor, op As Op, value As Object) As WhereBuilder
        Conditions.Add(Tuple.Create(descriptor, op, value))
        Return Me
    End Function
End Class

''' <summary>How a load builder makes an entity from a row and reads its data key.</summary>
Public MustInherit Class LoadBuilderEntityFactory
    Public Property UseDataContext As Boolean
    Public Property KeyCanBeNull As Boolean

    Friend MustOverride ReadOnly Property KeyDescriptors As List(Of BusinessEntityPropertyDescriptor)
    Friend MustOverride Function CreateKey(values As Object()) As DataKey
    Friend MustOverride Function CreateEntity() As Object
End Class

Public Class LoadBuilderEntityFactory(Of TKey As {DataKey, New}, TEntity)
    Inherits LoadBuilderEntityFactory

    Private ReadOnly m_Factory As Func(Of TEntity)
    Private ReadOnly m_KeyElements As New List(Of Tuple(Of BusinessEntityPropertyDescriptor, Action(Of TKey, Object)))

    Friend Sub New(factory As Func(Of TEntity), keyCanBeNull As Boolean)
        m_Factory = factory
        Me.KeyCanBeNull = keyCanBeNull
    End Sub

    Public Function AddDataKeyElement(Of TValue)(descriptor As BusinessEntityPropertyDescriptor, setter As Action(Of TKey, TValue)) As LoadBuilderEntityFactory(Of TKey, TEntity)
        m_KeyElements.Add(Tuple.Create(Of BusinessEntityPropertyDescriptor, Action(Of TKey, Object))(descriptor, Sub(k, v) setter(k, SqlHelper.ConvertTo(Of TValue)(v))))
        Return Me
    End Function

    Friend Overrides ReadOnly Property KeyDescriptors As List(Of BusinessEntityPropertyDescriptor)
        Get
            Return m_KeyElements.Select(Function(e) e.Item1).ToList()
        End Get
    End Property

    Friend Overrides Function CreateKey(values As Object()) As DataKey
        If values.Any(Function(v) v Is Nothing) AndAlso KeyCanBeNull Then Return Nothing
        Dim key As New TKey
        For i = 0 To m_KeyElements.Count - 1
            m_KeyElements(i).Item2.Invoke(key, values(i))
        Next
        Return key
    End Function

    Friend Overrides Function CreateEntity() As Object
        Return m_Factory()
    End Function
End Class

''' <summary>
''' Loads entities of one table: an aliased SELECT of the key and the columns added, the join
''' text and the where conditions, each row made into an entity by the factory. With
''' UseDataContext, a row whose key is already known refreshes that entity in place.
''' </summary>
Public Class SqlLoadBuilderWithContext(Of T)
    Private Shared ReadOnly s_DataContext As New Dictionary(Of DataKey, WeakReference)

    Public Property DatabaseTable As String
    Public ReadOnly Property DatabaseTableAlias As String = "t"
    Public Property DatabaseTableJoinQuery As String
    Public Property EndLoadData As Boolean = True
    Public Property QueryTimeout As Integer = 30
    Public ReadOnly Property WhereBuilder As New WhereBuilder
    Private m_Factory As LoadBuilderEntityFactory
    Private ReadOnly m_Columns As New List(Of Tuple(Of BusinessEntityPropertyDescriptor, Action(Of T, Object)))

    Public Function GetAndSetEntityFactory(Of TKey As Structure)(factory As Func(Of T), KeyCanBeNull As Boolean) As LoadBuilderEntityFactory(Of DataKey(Of TKey), T)
        Dim result As New LoadBuilderEntityFactory(Of DataKey(Of TKey), T)(factory, KeyCanBeNull)
        m_Factory = result
        Return result
    End Function

    Public Function GetAndSetEntityFactory(Of TKey1 As Structure, TKey2 As Structure)(factory As Func(Of T), KeyCanBeNull As Boolean) As LoadBuilderEntityFactory(Of DataKey(Of TKey1, TKey2), T)
        Dim result As New LoadBuilderEntityFactory(Of DataKey(Of TKey1, TKey2), T)(factory, KeyCanBeNull)
        m_Factory = result
        Return result
    End Function

    Public Function AddColumn(Of TValue)(descriptor As BusinessEntityPropertyDescriptor, setter As Action(Of T, TValue)) As SqlLoadBuilderWithContext(Of T)
        m_Columns.Add(Tuple.Create(Of BusinessEntityPropertyDescriptor, Action(Of T, Object))(descriptor, Sub(e, v) setter(e, SqlHelper.ConvertTo(Of TValue)(v))))
        Return Me
    End Function

    Public Function AddColumn(Of TValue, TEntity As T)(descriptor As BusinessEntityPropertyDescriptor, setter As Action(Of TEntity, TValue)) As SqlLoadBuilderWithContext(Of T)
        Return AddColumn(Of TValue)(descriptor, Sub(e As T, v As TValue) setter(DirectCast(CObj(e), TEntity), v))
    End Function

    ''' <summary>The UTC value stored comes back as local time.</summary>
    Public Function AddUtcDateColumn(descriptor As BusinessEntityPropertyDescriptor, setter As Action(Of T, Date?)) As SqlLoadBuilderWithContext(Of T)
        Return AddColumn(Of Date?)(descriptor, Sub(e, v) setter(e, If(v.HasValue, Date.SpecifyKind(v.Value, DateTimeKind.Utc).ToLocalTime(), v)))
    End Function

    Public Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of T)
        Dim keys = m_Factory.KeyDescriptors
        Dim columns = keys.Concat(m_Columns.Select(Function(c) c.Item1)).Select(Function(d) $"{DatabaseTableAlias}.[{d.DatabaseColumnName}]")
        Dim parameters As New List(Of Object)
        Dim sql As New Text.StringBuilder($"SELECT {String.Join(", ", columns)} FROM [dbo].[{DatabaseTable}] {DatabaseTableAlias}")
        If Not String.IsNullOrEmpty(DatabaseTableJoinQuery) Then sql.Append(" ").Append(DatabaseTableJoinQuery)
        If WhereBuilder.Conditions.Count > 0 Then
            sql.Append(" WHERE ").Append(String.Join(" AND ", WhereBuilder.Conditions.Select(Function(c)
                                                                                            parameters.Add(SqlBuilder.ToDatabaseValue(c.Item3, False))
                                                                                            Return $"{DatabaseTableAlias}.[{c.Item1.DatabaseColumnName}] {SqlBuilder.SqlOperator(c.Item2)} @p{parameters.Count - 1}"
                                                                                        End Function)))
        End If
        If keys.Count > 0 Then sql.Append(" ORDER BY ").Append(String.Join(", ", keys.Select(Function(d) $"{DatabaseTableAlias}.[{d.DatabaseColumnName}]")))

        Dim rows As New List(Of Object())
        Using cmd = SqlHelper.CreateCommand(sql.ToString(), sqlConn, sqlTrans, parameters)
            cmd.CommandTimeout = QueryTimeout
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    rows.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) If(reader.IsDBNull(i), Nothing, reader.GetValue(i))).ToArray())
                End While
            End Using
        End Using

        Dim result As New List(Of T)
        For Each row In rows
            Dim key = m_Factory.CreateKey(row.Take(keys.Count).ToArray())
            Dim entity = FindOrCreate(key)
            Dim businessEntity = TryCast(entity, BusinessEntityBase)
            If businessEntity IsNot Nothing Then
                businessEntity.m_IsLoading = True
                businessEntity.DataKeyValue = key
            End If
            For i = 0 To m_Columns.Count - 1
                m_Columns(i).Item2.Invoke(entity, row(keys.Count + i))
            Next
            If EndLoadData AndAlso TypeOf entity Is BusinessEntityBaseWithSavePattern Then DirectCast(CObj(entity), BusinessEntityBaseWithSavePattern).EndLoadEntity()
            result.Add(entity)
        Next
        Return result
    End Function

    Private Function FindOrCreate(key As DataKey) As T
        If Not m_Factory.UseDataContext OrElse key Is Nothing Then Return DirectCast(m_Factory.CreateEntity(), T)
        SyncLock s_DataContext
            Dim known As WeakReference = Nothing
            If s_DataContext.TryGetValue(key, known) AndAlso known.Target IsNot Nothing Then Return DirectCast(known.Target, T)
            Dim entity = DirectCast(m_Factory.CreateEntity(), T)
            s_DataContext(key) = New WeakReference(entity)
            Return entity
        End SyncLock
    End Function
End Class
