' Stand-in for FenvoRix.Foundation (the maker's framework, not to be had here): the save
' builder and the load builder with its entity factories and where clause. Called members only.
Imports System.Data.SqlClient

Public Enum Op
    [Equals]
    Equal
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

    ''' <summary>The local time given is stored as UTC.</summary>
    Public Function AddUtcDateColumn(descriptor As BusinessEntityPropertyDescriptor, value As Date?) As SqlBuilderColumn
        Dim column = AddColumn(descriptor, value)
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
End Class

Public Class LoadBuilderEntityFactory(Of TKey As DataKey, TEntity)
    Inherits LoadBuilderEntityFactory

    Friend ReadOnly Factory As Func(Of TEntity)
    Friend ReadOnly KeyElements As New List(Of Tuple(Of BusinessEntityPropertyDescriptor, Action(Of TKey, Object)))

    Friend Sub New(factory As Func(Of TEntity), keyCanBeNull As Boolean)
        Me.Factory = factory
        Me.KeyCanBeNull = keyCanBeNull
    End Sub

    Public Function AddDataKeyElement(Of TValue)(descriptor As BusinessEntityPropertyDescriptor, setter As Action(Of TKey, TValue)) As LoadBuilderEntityFactory(Of TKey, TEntity)
        KeyElements.Add(Tuple.Create(Of BusinessEntityPropertyDescriptor, Action(Of TKey, Object))(descriptor, Sub(k, v) setter(k, CType(v, TValue))))
        Return Me
    End Function
End Class

''' <summary>
''' Loads entities of one table: an aliased SELECT of the columns added, the join text and the
''' where conditions, with each row made into an entity by the factory.
''' </summary>
Public Class SqlLoadBuilderWithContext(Of T)
    Public Property DatabaseTable As String
    Public ReadOnly Property DatabaseTableAlias As String = "t"
    Public Property DatabaseTableJoinQuery As String
    Public Property EndLoadData As Boolean = True
    Public Property QueryTimeout As Integer = 30
    Public ReadOnly Property WhereBuilder As New WhereBuilder
    Friend m_Factory As LoadBuilderEntityFactory
    Friend ReadOnly Columns As New List(Of Tuple(Of BusinessEntityPropertyDescriptor, Action(Of T, Object), Boolean))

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
        Columns.Add(Tuple.Create(Of BusinessEntityPropertyDescriptor, Action(Of T, Object), Boolean)(descriptor, Sub(e, v) setter(e, CType(v, TValue)), False))
        Return Me
    End Function

    Public Function AddColumn(Of TValue, TEntity As T)(descriptor As BusinessEntityPropertyDescriptor, setter As Action(Of TEntity, TValue)) As SqlLoadBuilderWithContext(Of T)
        Return AddColumn(Of TValue)(descriptor, Sub(e As T, v As TValue) setter(DirectCast(CObj(e), TEntity), v))
    End Function

    ''' <summary>The UTC value stored comes back as local time.</summary>
    Public Function AddUtcDateColumn(descriptor As BusinessEntityPropertyDescriptor, setter As Action(Of T, Date?)) As SqlLoadBuilderWithContext(Of T)
        Columns.Add(Tuple.Create(Of BusinessEntityPropertyDescriptor, Action(Of T, Object), Boolean)(descriptor, Sub(e, v) setter(e, CType(v, Date?)), True))
        Return Me
    End Function

    Public Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of T)
        Throw New NotImplementedException("Loading entities: see the issue 'Entities load and save'.")
    End Function
End Class
