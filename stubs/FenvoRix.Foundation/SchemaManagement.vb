' Stand-in for FenvoRix.Foundation (the maker's framework, not to be had here): the database
' schema engine that runs versioned upgrade scripts as plain T-SQL. Called members only.
Imports System.Data.SqlClient

''' <summary>Runs SQL with values bound in order as @p0, @p1 ..., for the stand-ins.</summary>
Public NotInheritable Class SqlHelper
    Private Sub New()
    End Sub

    Public Shared Function Scalar(sql As String, connection As SqlConnection, transaction As SqlTransaction, Optional parameters As IList(Of Object) = Nothing) As Object
        Using cmd = CreateCommand(sql, connection, transaction, parameters)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Shared Function Exists(sql As String, connection As SqlConnection, transaction As SqlTransaction, Optional parameters As IList(Of Object) = Nothing) As Boolean
        Using cmd = CreateCommand(sql, connection, transaction, parameters)
            Using reader = cmd.ExecuteReader()
                Return reader.Read()
            End Using
        End Using
    End Function

    Public Shared Function Execute(sql As String, connection As SqlConnection, transaction As SqlTransaction, Optional parameters As IList(Of Object) = Nothing) As Integer
        Using cmd = CreateCommand(sql, connection, transaction, parameters)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function CreateCommand(sql As String, connection As SqlConnection, transaction As SqlTransaction, parameters As IList(Of Object)) As SqlCommand
        Dim cmd As New SqlCommand(sql, connection, transaction)
        If parameters IsNot Nothing Then
            For i = 0 To parameters.Count - 1
                cmd.Parameters.AddWithValue("@p" & i, If(parameters(i), DBNull.Value))
            Next
        End If
        Return cmd
    End Function

    ''' <summary>A database value as T; NULL gives Nothing.</summary>
    Public Shared Function ConvertTo(Of T)(value As Object) As T
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
        Dim target = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
        If target.IsEnum Then Return CType([Enum].ToObject(target, value), T)
        If target Is GetType(Guid) AndAlso TypeOf value Is String Then Return CType(CObj(Guid.Parse(CStr(value))), T)
        If TypeOf value Is IConvertible AndAlso target IsNot GetType(Guid) Then Return CType(Convert.ChangeType(value, target, Globalization.CultureInfo.InvariantCulture), T)
        Return CType(value, T)
    End Function
End Class

''' <summary>
''' Tells a database's schema version from the program's, and upgrades it by running each script
''' above the stored version in order.
''' </summary>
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

    Public ReadOnly Property ProgramDatabaseSchemaVersion As Integer
        Get
            Return SqlScripts.Max(Function(s) s.SqlScriptVersion)
        End Get
    End Property

    Protected Function Exists(sql As String, sqlTransaction As SqlTransaction) As Boolean
        Return SqlHelper.Exists(sql, sqlTransaction.Connection, sqlTransaction)
    End Function

    Protected Function [Select](Of T)(columnName As String, fromClause As String, sqlTransaction As SqlTransaction) As T
        Return SqlHelper.ConvertTo(Of T)(SqlHelper.Scalar($"SELECT [{columnName}] {fromClause}", sqlTransaction.Connection, sqlTransaction))
    End Function

    Public Function GetDatabaseSchemaVersionMatch(connection As SqlConnection) As DatabaseSchemaMismatchEnum
        Dim actual As Integer
        Using transaction = connection.BeginTransaction()
            actual = ActualDatabaseSchemaVersion(transaction)
            transaction.Commit()
        End Using
        Dim program = ProgramDatabaseSchemaVersion
        If actual < program Then Return DatabaseSchemaMismatchEnum.DatabaseOlderThanProgram
        If actual > program Then Return DatabaseSchemaMismatchEnum.DatabaseNewerThanProgram
        Return DatabaseSchemaMismatchEnum.Match
    End Function

    ''' <summary>Runs the scripts above the database's version; returns how many ran.</summary>
    Public Function UpgradeDatabase(connection As SqlConnection) As Integer
        Return SqlScripts.OrderBy(Function(s) s.SqlScriptVersion).Count(Function(s) s.Run(connection))
    End Function
End Class

Public MustInherit Class CsSqlScriptBase
    Public MustOverride ReadOnly Property SqlScriptVersion As Integer

    ''' <summary>Runs the script when the database is below its version; True when it ran.</summary>
    Friend MustOverride Function Run(connection As SqlConnection) As Boolean
End Class

''' <summary>
''' One upgrade script: tables and columns defined fluently, records inserted, updated and
''' deleted, all as plain T-SQL. It runs in one transaction under the database semaphore, and
''' stores its version at the end.
''' </summary>
Public MustInherit Class CsSqlScriptV2
    Inherits CsSqlScriptBase

    Private m_Connection As SqlConnection
    Private m_Transaction As SqlTransaction

    Protected Sub New()
    End Sub

    Protected MustOverride ReadOnly Property DefaultSchema() As String
    Protected MustOverride Sub SetDatabaseSemaphore(semaphoreID As Guid?)
    Protected MustOverride Function GetDatabaseSemaphore() As Guid?
    Protected MustOverride Function GetDatabaseVersion() As Integer
    Protected MustOverride Sub SetDatabaseVersion()
    Protected MustOverride Sub ExecuteSQLScriptStub()

    Friend Overrides Function Run(connection As SqlConnection) As Boolean
        m_Connection = connection
        m_Transaction = Nothing
        If GetDatabaseVersion() >= SqlScriptVersion Then Return False
        If GetDatabaseSemaphore() IsNot Nothing Then Throw New InvalidOperationException("The database is being upgraded by another process.")
        SetDatabaseSemaphore(Guid.NewGuid())
        Try
            m_Transaction = connection.BeginTransaction()
            ExecuteSQLScriptStub()
            SetDatabaseVersion()
            m_Transaction.Commit()
            OnPrint($"Script {SqlScriptVersion}: {m_ActualChanges} of {m_PossibleChanges} possible changes made.")
        Catch
            m_Transaction?.Rollback()
            Throw
        Finally
            m_Transaction = Nothing
            SetDatabaseSemaphore(Nothing)
        End Try
        Return True
    End Function

    Protected Function DefineTable(name As String) As SqlTable
        Return New SqlTable(Me, name)
    End Function

    Protected Function ReferenceTable(name As String) As SqlTable
        Return New SqlTable(Me, name)
    End Function

    Protected Function ReferenceTableColumn(table As String, column As String) As SqlColumn
        Return New SqlColumn(New SqlTable(Me, table), column, Nothing)
    End Function

    Protected Function Exists(sql As String) As Boolean
        Return SqlHelper.Exists(sql, m_Connection, m_Transaction)
    End Function

    Protected Function [Select](Of T)(column As String, fromClause As String) As T
        Return SqlHelper.ConvertTo(Of T)(SqlHelper.Scalar($"SELECT [{column}] {fromClause}", m_Connection, m_Transaction))
    End Function

    Protected Function SelectCount(tableName As String) As Integer
        Return Convert.ToInt32(SqlHelper.Scalar($"SELECT COUNT(*) FROM [{DefaultSchema}].[{tableName}]", m_Connection, m_Transaction))
    End Function

    Protected Sub OnPrint(text As String)
        LogFile.EnterTrace(Me.GetType().Name, text)
    End Sub

    Private m_ActualChanges As Integer
    Private m_PossibleChanges As Integer

    Protected Sub IncrementActualChanges()
        m_ActualChanges += 1
    End Sub

    Protected Sub IncrementPossibleChanges()
        m_PossibleChanges += 1
    End Sub

    Private Function ExecuteSql(sql As String, Optional parameters As IList(Of Object) = Nothing) As Integer
        Return SqlHelper.Execute(sql, m_Connection, m_Transaction, parameters)
    End Function

    Public Class SqlCustomCommand
        Private ReadOnly m_Script As CsSqlScriptV2

        Public Sub New(script As CsSqlScriptV2)
            m_Script = script
        End Sub

        Public Sub ExecuteCommand(sql As String)
            m_Script.ExecuteSql(sql)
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

        ''' <summary>Columns are NOT NULL unless set nullable; a function default stays unquoted.</summary>
        Friend Function GetSqlDefinition() As String
            Dim definition = $"[{ColumnName}] {SqlType}"
            If IdentitySeed.HasValue Then definition &= $" IDENTITY({IdentitySeed},{IdentityIncrement})"
            If IsSparse Then definition &= " SPARSE"
            definition &= If(IsNullable AndAlso Not IsPrimaryKey, " NULL", " NOT NULL")
            If DefaultConstraintValue IsNot Nothing Then
                definition &= " DEFAULT " & If(DefaultConstraintValue.EndsWith(")"), DefaultConstraintValue, "'" & DefaultConstraintValue.Replace("'", "''") & "'")
            End If
            Return definition
        End Function

        Friend ReadOnly Property ForeignKeyName As String
            Get
                Return $"FK_{Table.TableName}_{ForeignKey.Table.TableName}"
            End Get
        End Property

        Friend Function GetForeignKeyDefinition() As String
            Return $"CONSTRAINT [{ForeignKeyName}] FOREIGN KEY ([{ColumnName}]) REFERENCES [{ForeignKey.Table.Schema}].[{ForeignKey.Table.TableName}] ([{ForeignKey.ColumnName}])"
        End Function
    End Class

    Public Class SqlPrimaryKey
        Private ReadOnly m_Table As SqlTable

        Friend Sub New(table As SqlTable)
            m_Table = table
        End Sub

        Public Function GetSqlDefinition() As String
            Return $"CONSTRAINT [PK_{m_Table.TableName}] PRIMARY KEY ({String.Join(", ", m_Table.Columns.Where(Function(c) c.IsPrimaryKey).Select(Function(c) $"[{c.ColumnName}]"))})"
        End Function
    End Class

    ''' <summary>
    ''' An INSERT, UPDATE or DELETE of one table. An insert whose identifying values already stand
    ''' is skipped, so a script that runs again changes nothing.
    ''' </summary>
    Public Class SqlRecordBuilder
        Private ReadOnly m_Table As SqlTable
        Private ReadOnly m_Verb As String
        Private ReadOnly m_Values As New List(Of Tuple(Of String, Object, Boolean))
        Private ReadOnly m_Conditions As New List(Of String)
        Private ReadOnly m_Parameters As New List(Of Object)

        Friend Sub New(table As SqlTable, verb As String)
            m_Table = table
            m_Verb = verb
        End Sub

        Private Function AddParameter(value As Object) As String
            m_Parameters.Add(value)
            Return "@p" & (m_Parameters.Count - 1)
        End Function

        Public Function [Set](column As String, value As Object, Optional identifiesRecord As Boolean = False) As SqlRecordBuilder
            m_Values.Add(Tuple.Create(column, value, identifiesRecord))
            Return Me
        End Function

        Public Function Where(column As String, op As Op, value As Object) As SqlRecordBuilder
            m_Conditions.Add($"[{column}] {SqlBuilder.SqlOperator(op)} {AddParameter(value)}")
            Return Me
        End Function

        Public Function Where(column As String, op As NullOp) As SqlRecordBuilder
            m_Conditions.Add($"[{column}] {If(op = NullOp.IsNull, "IS NULL", "IS NOT NULL")}")
            Return Me
        End Function

        Public Function Where(condition As String) As SqlRecordBuilder
            m_Conditions.Add($"({condition})")
            Return Me
        End Function

        Public Sub Commit(description As String)
            Dim script = m_Table.Script
            Dim target = m_Table.SchemaTableWithBrackets
            Dim sql As String
            Select Case m_Verb
                Case "INSERT"
                    Dim identifying = m_Values.Where(Function(v) v.Item3).ToList()
                    If identifying.Count > 0 Then
                        Dim check = String.Join(" AND ", identifying.Select(Function(v) $"[{v.Item1}] = {AddParameter(v.Item2)}"))
                        Dim found = SqlHelper.Exists($"SELECT NULL FROM {target} WHERE {check}", script.m_Connection, script.m_Transaction, m_Parameters)
                        script.IncrementPossibleChanges()
                        If found Then
                            script.OnPrint($"SKIPPING: {description}. Reason: Already Exists.")
                            Return
                        End If
                        m_Parameters.Clear()
                    End If
                    Dim columns = String.Join(", ", m_Values.Select(Function(v) $"[{v.Item1}]"))
                    Dim values = String.Join(", ", m_Values.Select(Function(v) AddParameter(v.Item2)))
                    sql = $"INSERT INTO {target} ({columns}) VALUES ({values})"
                Case "UPDATE"
                    Dim assignments = String.Join(", ", m_Values.Select(Function(v) $"[{v.Item1}] = {AddParameter(v.Item2)}"))
                    sql = $"UPDATE {target} SET {assignments}"
                Case Else
                    sql = $"DELETE FROM {target}"
            End Select
            If m_Conditions.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", m_Conditions)
            script.ExecuteSql(sql, m_Parameters)
            script.OnPrint(description)
            script.IncrementActualChanges()
        End Sub

    End Class

    Public Class SqlTable
        Friend ReadOnly Script As CsSqlScriptV2
        Friend ReadOnly Columns As New List(Of SqlColumn)

        Friend Sub New(script As CsSqlScriptV2, name As String)
            Me.Script = script
            TableName = name
        End Sub

        Public ReadOnly Property TableName As String

        Friend ReadOnly Property Schema As String
            Get
                Return Script.DefaultSchema
            End Get
        End Property

        Public ReadOnly Property SchemaTableWithBrackets As String
            Get
                Return $"[{Schema}].[{TableName}]"
            End Get
        End Property

        Public ReadOnly Property Exists As Boolean
            Get
                Return SqlHelper.Scalar($"SELECT OBJECT_ID(N'{SchemaTableWithBrackets}', 'U')", Script.m_Connection, Script.m_Transaction) IsNot DBNull.Value
            End Get
        End Property

        Public ReadOnly Property PrimaryKey As SqlPrimaryKey
            Get
                Return New SqlPrimaryKey(Me)
            End Get
        End Property

        Private Function Define(name As String, sqlType As String) As SqlColumn
            Dim column As New SqlColumn(Me, name, sqlType)
            Columns.RemoveAll(Function(c) String.Equals(c.ColumnName, name, StringComparison.OrdinalIgnoreCase))
            Columns.Add(column)
            Return column
        End Function

        Public Function DefineIntColumn(name As String) As SqlColumn
            Return Define(name, "int")
        End Function

        Public Function DefineBigIntColumn(name As String) As SqlColumn
            Return Define(name, "bigint")
        End Function

        ''' <summary>A length of -1 means nvarchar(max).</summary>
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
            Return Columns.First(Function(c) String.Equals(c.ColumnName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function ColumnExists(name As String) As Boolean
            Return SqlHelper.Exists("SELECT NULL FROM INFORMATION_SCHEMA.COLUMNS WHERE LOWER(TABLE_NAME) = LOWER(@p0) AND LOWER(COLUMN_NAME) = LOWER(@p1)",
                                    Script.m_Connection, Script.m_Transaction, New Object() {TableName, name})
        End Function

        Private Function ConstraintExists(name As String) As Boolean
            Return SqlHelper.Exists("SELECT NULL FROM sys.objects WHERE name = @p0", Script.m_Connection, Script.m_Transaction, New Object() {name})
        End Function

        ''' <summary>Creates the table with its keys; False when it stood already.</summary>
        Public Function CreateTable() As Boolean
            Script.IncrementPossibleChanges()
            If Exists Then
                Script.OnPrint($"SKIPPING: Creating the '{TableName}' table. Reason: Already Exists.")
                Return False
            End If
            Dim parts = Columns.Select(Function(c) c.GetSqlDefinition()).ToList()
            If Columns.Any(Function(c) c.IsPrimaryKey) Then parts.Add(PrimaryKey.GetSqlDefinition())
            parts.AddRange(Columns.Where(Function(c) c.ForeignKey IsNot Nothing).Select(Function(c) c.GetForeignKeyDefinition()))
            Script.ExecuteSql($"CREATE TABLE {SchemaTableWithBrackets} ({String.Join(", ", parts)})")
            Script.OnPrint($"Creating the '{TableName}' table.")
            Script.IncrementActualChanges()
            Return True
        End Function

        ''' <summary>Adds the defined columns that the table lacks, with their foreign keys.</summary>
        Public Function AddColumns() As List(Of SqlColumn)
            Dim added = Columns.Where(Function(c) Not ColumnExists(c.ColumnName)).ToList()
            For Each column In added
                Script.ExecuteSql($"ALTER TABLE {SchemaTableWithBrackets} ADD {column.GetSqlDefinition()}")
                Script.OnPrint($"Adding the '{column.ColumnName}' column to the '{TableName}' table.")
                Script.IncrementActualChanges()
            Next
            AddForeignKeys(added)
            Return added
        End Function

        Public Sub AlterColumns()
            For Each column In Columns
                Script.ExecuteSql($"ALTER TABLE {SchemaTableWithBrackets} ALTER COLUMN [{column.ColumnName}] {column.SqlType}{If(column.IsNullable AndAlso Not column.IsPrimaryKey, " NULL", " NOT NULL")}")
                Script.OnPrint($"Altering the '{column.ColumnName}' column of the '{TableName}' table.")
            Next
        End Sub

        Public Sub AddForeignKeys()
            AddForeignKeys(Columns)
        End Sub

        Private Sub AddForeignKeys(candidates As IEnumerable(Of SqlColumn))
            For Each column In candidates.Where(Function(c) c.ForeignKey IsNot Nothing AndAlso Not ConstraintExists(c.ForeignKeyName)).ToList()
                Script.ExecuteSql($"ALTER TABLE {SchemaTableWithBrackets} ADD {column.GetForeignKeyDefinition()}")
                Script.OnPrint($"Adding the foreign key '{column.ForeignKeyName}'.")
            Next
        End Sub

        Public Function InsertRecord() As SqlRecordBuilder
            Return New SqlRecordBuilder(Me, "INSERT")
        End Function

        Public Function UpdateRecords(Optional tableAlias As String = Nothing) As SqlRecordBuilder
            Return New SqlRecordBuilder(Me, "UPDATE")
        End Function

        Public Function DeleteRecords() As SqlRecordBuilder
            Return New SqlRecordBuilder(Me, "DELETE")
        End Function
    End Class
End Class
