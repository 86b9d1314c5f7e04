' Stand-in for FenvoRix.Foundation (the maker's framework, not to be had here): the database
' schema engine that runs versioned upgrade scripts. Called members only.
Imports System.Data.SqlClient

Public MustInherit Class DatabaseSchemaManagement
    Public Enum DatabaseSchemaMismatchEnum
        Match
        DatabaseOlderThanProgram
        DatabaseNewerThanProgram
    End Enum

    Protected Sub New()
    End Sub

    Protected MustOverride ReadOnly Property ActualDatabaseSchemaVersion(sqlTransaction As SqlTransaction) As Integer
    Public MustOverride ReadOnly Property SqlScripts() As List(Of CsSqlScriptBase)
    Public MustOverride Function IsAuthenticationRequired(sqlConnection As SqlConnection, isOnlineDatabase As Boolean) As Boolean

    Protected Function Exists(sql As String, sqlTransaction As SqlTransaction) As Boolean
        Throw New NotImplementedException("Schema management: see the issue 'The OnSite Service database'.")
    End Function

    Protected Function [Select](Of T)(columnName As String, fromClause As String, sqlTransaction As SqlTransaction) As T
        Throw New NotImplementedException("Schema management: see the issue 'The OnSite Service database'.")
    End Function

    Public Function GetDatabaseSchemaVersionMatch(connection As SqlConnection) As DatabaseSchemaMismatchEnum
        Throw New NotImplementedException("Schema management: see the issue 'The OnSite Service database'.")
    End Function
End Class

Public MustInherit Class CsSqlScriptBase
    Public MustOverride ReadOnly Property SqlScriptVersion As Integer
End Class

''' <summary>
''' One upgrade script: tables and columns defined fluently, records inserted, updated and
''' deleted, all as plain T-SQL.
''' </summary>
Public MustInherit Class CsSqlScriptV2
    Inherits CsSqlScriptBase

    Protected Sub New()
    End Sub

    Protected MustOverride ReadOnly Property DefaultSchema() As String
    Protected MustOverride Sub SetDatabaseSemaphore(semaphoreID As Guid?)
    Protected MustOverride Function GetDatabaseSemaphore() As Guid?
    Protected MustOverride Function GetDatabaseVersion() As Integer
    Protected MustOverride Sub SetDatabaseVersion()
    Protected MustOverride Sub ExecuteSQLScriptStub()

    Protected Function DefineTable(name As String) As SqlTable
        Return New SqlTable(Me, name)
    End Function

    Protected Function ReferenceTable(name As String) As SqlTable
        Return New SqlTable(Me, name)
    End Function

    Protected Function ReferenceTableColumn(table As String, column As String) As SqlColumn
        Return New SqlColumn(New SqlTable(Me, table), column, "int")
    End Function

    Protected Function Exists(sql As String) As Boolean
        Throw NotReady()
    End Function

    Protected Function [Select](Of T)(column As String, fromClause As String) As T
        Throw NotReady()
    End Function

    Protected Function SelectCount(tableName As String) As Integer
        Throw NotReady()
    End Function

    Protected Sub OnPrint(text As String)
        LogFile.EnterTrace(Me.GetType().Name, text)
    End Sub

    Protected Sub IncrementActualChanges()
    End Sub

    Protected Sub IncrementPossibleChanges()
    End Sub

    Private Shared Function NotReady() As Exception
        Return New NotImplementedException("Schema scripts: see the issue 'The OnSite Service database'.")
    End Function

    Public Class SqlCustomCommand
        Public Sub New(script As CsSqlScriptV2)
        End Sub

        Public Sub ExecuteCommand(sql As String)
            Throw NotReady()
        End Sub
    End Class

    Public Class SqlColumn
        Friend Sub New(table As SqlTable, name As String, sqlType As String)
            Me.Table = table
            ColumnName = name
            Me.SqlType = sqlType
        End Sub

        Public ReadOnly Property Table As SqlTable
        Public ReadOnly Property ColumnName As String
        Public ReadOnly Property SqlType As String
        Public Property IsPrimaryKey As Boolean
        Public Property IsNullable As Boolean
        Public Property IsSparse As Boolean
        Public Property IdentitySeed As Integer?
        Public Property IdentityIncrement As Integer
        Public Property ForeignKey As SqlColumn
        Public Property DefaultConstraintValue As String

        Public Function SetPrimaryKey() As SqlColumn
            IsPrimaryKey = True
            Return Me
        End Function

        Public Function SetIdentity(seed As Integer, increment As Integer) As SqlColumn
            IdentitySeed = seed
            IdentityIncrement = increment
            Return Me
        End Function

        Public Function SetForeignKey(column As SqlColumn) As SqlColumn
            ForeignKey = column
            Return Me
        End Function

        Public Function SetNullable(value As Boolean) As SqlColumn
            IsNullable = value
            Return Me
        End Function

        Public Function SetSparse(value As Boolean) As SqlColumn
            IsSparse = value
            Return Me
        End Function

        Public Function SetDefaultConstraintValue(value As String) As SqlColumn
            DefaultConstraintValue = value
            Return Me
        End Function
    End Class

    Public Class SqlPrimaryKey
        Public Function GetSqlDefinition() As String
            Throw NotReady()
        End Function
    End Class

    Public Class SqlRecordBuilder
        Public Function [Set](column As String, value As Object, Optional identifiesRecord As Boolean = False) As SqlRecordBuilder
            Return Me
        End Function

        Public Function Where(column As String, op As Op, value As Object) As SqlRecordBuilder
            Return Me
        End Function

        Public Function Where(column As String, op As NullOp) As SqlRecordBuilder
            Return Me
        End Function

        Public Function Where(condition As String) As SqlRecordBuilder
            Return Me
        End Function

        Public Sub Commit(description As String)
            Throw NotReady()
        End Sub
    End Class

    Public Class SqlTable
        Private ReadOnly m_Script As CsSqlScriptV2
        Private ReadOnly m_Columns As New List(Of SqlColumn)

        Friend Sub New(script As CsSqlScriptV2, name As String)
            m_Script = script
            TableName = name
        End Sub

        Public ReadOnly Property TableName As String

        Public ReadOnly Property SchemaTableWithBrackets As String
            Get
                Return $"[{m_Script.DefaultSchema}].[{TableName}]"
            End Get
        End Property

        Public ReadOnly Property Exists As Boolean
            Get
                Throw NotReady()
            End Get
        End Property

        Public ReadOnly Property PrimaryKey As SqlPrimaryKey
            Get
                Return New SqlPrimaryKey()
            End Get
        End Property

        Private Function Define(name As String, sqlType As String) As SqlColumn
            Dim column As New SqlColumn(Me, name, sqlType)
            m_Columns.RemoveAll(Function(c) String.Equals(c.ColumnName, name, StringComparison.OrdinalIgnoreCase))
            m_Columns.Add(column)
            Return column
        End Function

        Public Function DefineIntColumn(name As String) As SqlColumn
            Return Define(name, "int")
        End Function

        Public Function DefineBigIntColumn(name As String) As SqlColumn
            Return Define(name, "bigint")
        End Function

        Public Function DefineNVarCharColumn(name As String, length As Integer) As SqlColumn
            Return Define(name, If(length < 0, "nvarchar(max)", $"nvarchar({length})"))
        End Function

        Public Function DefineBitColumn(name As String) As SqlColumn
            Return Define(name, "bit")
        End Function

        Public Function DefineDateTimeColumn(name As String) As SqlColumn
            Return Define(name, "datetime")
        End Function

        Public Function DefineUniqueIdentifierColumn(name As String) As SqlColumn
            Return Define(name, "uniqueidentifier")
        End Function

        Public Function GetColumn(name As String) As SqlColumn
            Return m_Columns.First(Function(c) String.Equals(c.ColumnName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function CreateTable() As Boolean
            Throw NotReady()
        End Function

        Public Function AddColumns() As List(Of SqlColumn)
            Throw NotReady()
        End Function

        Public Sub AlterColumns()
            Throw NotReady()
        End Sub

        Public Sub AddForeignKeys()
            Throw NotReady()
        End Sub

        Public Function InsertRecord() As SqlRecordBuilder
            Return New SqlRecordBuilder()
        End Function

        Public Function UpdateRecords(Optional tableAlias As String = Nothing) As SqlRecordBuilder
            Return New SqlRecordBuilder()
        End Function

        Public Function DeleteRecords() As SqlRecordBuilder
            Return New SqlRecordBuilder()
        End Function
    End Class
End Class
