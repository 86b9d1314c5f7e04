' Stand-in for FenvoRix.Foundation (the maker's framework, not to be had here): option codes
' and their domains, code load options and the named SQL connectivity. Called members only.
Imports System.Configuration
Imports System.Data.SqlClient

''' <summary>
''' A SQL Server connection named in the host's config file (connectionStrings).
''' </summary>
Public Class ConnectivitySqlConnection
    Private ReadOnly m_ConnectionName As String
    Private ReadOnly m_ApplicationName As String

    Public Sub New(connectionName As String, applicationName As String)
        m_ConnectionName = connectionName
        m_ApplicationName = applicationName
    End Sub

    Private ReadOnly Property ConnectionString As String
        Get
            Dim setting = ConfigurationManager.ConnectionStrings(m_ConnectionName)
            If setting Is Nothing OrElse String.IsNullOrEmpty(setting.ConnectionString) Then Return Nothing
            Return New SqlConnectionStringBuilder(setting.ConnectionString) With {.ApplicationName = m_ApplicationName}.ConnectionString
        End Get
    End Property

    Public ReadOnly Property IsInitialised As Boolean
        Get
            Return ConnectionString IsNot Nothing
        End Get
    End Property

    ''' <summary>A new connection, not yet open; the caller opens and disposes it.</summary>
    Public Function GetSqlConnection() As SqlConnection
        If Not IsInitialised Then Throw New InvalidOperationException($"No connection string named ""{m_ConnectionName}"" in the configuration file.")
        Return New SqlConnection(ConnectionString)
    End Function
End Class

''' <summary>Narrows a code load to a domain, or one code, through a temporary filter table.</summary>
Public Class CodeLoadOptions
    Public Property CodeNumber As Integer?
    Public Property DomainNumber As Integer?
    Public Property CodeDatabaseTableName As String
    Public Property WasFilterTableCreated As Boolean
    Public ReadOnly Property FilterTableName As String = "#CodeFilter" & Guid.NewGuid().ToString("N")

    ''' <summary>Fills the filter table with the keys of the codes that the numbers set pick.</summary>
    Public Sub CreateAndPopulateFilterTable(sqlConn As SqlConnection, sqlTrans As SqlTransaction)
        Dim conditions As New List(Of String)
        Dim values As New List(Of Object)
        If DomainNumber.HasValue Then conditions.Add("[DomainNumber] = @p" & values.Count) : values.Add(DomainNumber.Value)
        If CodeNumber.HasValue Then conditions.Add("[CodeNumber] = @p" & values.Count) : values.Add(CodeNumber.Value)
        If conditions.Count = 0 Then Return
        SqlHelper.Execute($"CREATE TABLE {FilterTableName} ([DomainNumber] int NOT NULL, [CodeNumber] int NOT NULL)", sqlConn, sqlTrans)
        SqlHelper.Execute($"INSERT INTO {FilterTableName} ([DomainNumber], [CodeNumber]) SELECT [DomainNumber], [CodeNumber] FROM [dbo].[{CodeDatabaseTableName}] WHERE {String.Join(" AND ", conditions)}", sqlConn, sqlTrans, values)
        WasFilterTableCreated = True
    End Sub
End Class

''' <summary>One option code: a domain and code number with general purpose values.</summary>
Public Class CodeBase
    Inherits BusinessEntityBaseWithSavePattern

    Public Shared ReadOnly DomainNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Integer)(Function(c) c.DomainNumber)
    Public Shared ReadOnly CodeNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Integer)(Function(c) c.CodeNumber)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, String)(Function(c) c.Name)
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, String)(Function(c) c.Description)
    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Boolean)(Function(c) c.Active)
    Public Shared ReadOnly String1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, String)(Function(c) c.String1)
    Public Shared ReadOnly String2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, String)(Function(c) c.String2)
    Public Shared ReadOnly String3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, String)(Function(c) c.String3)
    Public Shared ReadOnly String4Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, String)(Function(c) c.String4)
    Public Shared ReadOnly String5Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, String)(Function(c) c.String5)
    Public Shared ReadOnly Integer1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Integer?)(Function(c) c.Integer1)
    Public Shared ReadOnly Integer2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Integer?)(Function(c) c.Integer2)
    Public Shared ReadOnly Integer3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Integer?)(Function(c) c.Integer3)
    Public Shared ReadOnly Boolean1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Boolean?)(Function(c) c.Boolean1)
    Public Shared ReadOnly Boolean2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Boolean?)(Function(c) c.Boolean2)
    Public Shared ReadOnly Boolean3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Boolean?)(Function(c) c.Boolean3)
    Public Shared ReadOnly AuditDate1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Date?)(Function(c) c.AuditDate1)
    Public Shared ReadOnly AuditDate2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Date?)(Function(c) c.AuditDate2)
    Public Shared ReadOnly AuditDate3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CodeBase, Date?)(Function(c) c.AuditDate3)

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=False)>
    Public Property DomainNumber As Integer
        Get
            Return GetValue(Of Integer)(DomainNumberDescriptor)
        End Get
        Set(value As Integer)
            SetValue(DomainNumberDescriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=False)>
    Public Property CodeNumber As Integer
        Get
            Return GetValue(Of Integer)(CodeNumberDescriptor)
        End Get
        Set(value As Integer)
            SetValue(CodeNumberDescriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100)>
    Public Property Name As String
        Get
            Return GetValue(Of String)(NameDescriptor)
        End Get
        Set(value As String)
            SetValue(NameDescriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar)>
    Public Property Description As String
        Get
            Return GetValue(Of String)(DescriptionDescriptor)
        End Get
        Set(value As String)
            SetValue(DescriptionDescriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Active As Boolean
        Get
            Return GetValue(Of Boolean?)(ActiveDescriptor).GetValueOrDefault(True)
        End Get
        Set(value As Boolean)
            SetValue(ActiveDescriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar)>
    Public Property String1 As String
        Get
            Return GetValue(Of String)(String1Descriptor)
        End Get
        Set(value As String)
            SetValue(String1Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar)>
    Public Property String2 As String
        Get
            Return GetValue(Of String)(String2Descriptor)
        End Get
        Set(value As String)
            SetValue(String2Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar)>
    Public Property String3 As String
        Get
            Return GetValue(Of String)(String3Descriptor)
        End Get
        Set(value As String)
            SetValue(String3Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar)>
    Public Property String4 As String
        Get
            Return GetValue(Of String)(String4Descriptor)
        End Get
        Set(value As String)
            SetValue(String4Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar)>
    Public Property String5 As String
        Get
            Return GetValue(Of String)(String5Descriptor)
        End Get
        Set(value As String)
            SetValue(String5Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property Integer1 As Integer?
        Get
            Return GetValue(Of Integer?)(Integer1Descriptor)
        End Get
        Set(value As Integer?)
            SetValue(Integer1Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property Integer2 As Integer?
        Get
            Return GetValue(Of Integer?)(Integer2Descriptor)
        End Get
        Set(value As Integer?)
            SetValue(Integer2Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property Integer3 As Integer?
        Get
            Return GetValue(Of Integer?)(Integer3Descriptor)
        End Get
        Set(value As Integer?)
            SetValue(Integer3Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Boolean1 As Boolean?
        Get
            Return GetValue(Of Boolean?)(Boolean1Descriptor)
        End Get
        Set(value As Boolean?)
            SetValue(Boolean1Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Boolean2 As Boolean?
        Get
            Return GetValue(Of Boolean?)(Boolean2Descriptor)
        End Get
        Set(value As Boolean?)
            SetValue(Boolean2Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Boolean3 As Boolean?
        Get
            Return GetValue(Of Boolean?)(Boolean3Descriptor)
        End Get
        Set(value As Boolean?)
            SetValue(Boolean3Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="AuditDate1UTC")>
    Public Property AuditDate1 As Date?
        Get
            Return GetValue(Of Date?)(AuditDate1Descriptor)
        End Get
        Set(value As Date?)
            SetValue(AuditDate1Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="AuditDate2UTC")>
    Public Property AuditDate2 As Date?
        Get
            Return GetValue(Of Date?)(AuditDate2Descriptor)
        End Get
        Set(value As Date?)
            SetValue(AuditDate2Descriptor, value)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="AuditDate3UTC")>
    Public Property AuditDate3 As Date?
        Get
            Return GetValue(Of Date?)(AuditDate3Descriptor)
        End Get
        Set(value As Date?)
            SetValue(AuditDate3Descriptor, value)
        End Set
    End Property

    Public Overridable Sub ReloadFromDatabase(Optional sqlconn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing)
    End Sub

    Private Shared ReadOnly Property ValueDescriptors As BusinessEntityPropertyDescriptor()
        Get
            Return {NameDescriptor, DescriptionDescriptor, ActiveDescriptor, String1Descriptor, String2Descriptor, String3Descriptor, String4Descriptor, String5Descriptor,
                    Integer1Descriptor, Integer2Descriptor, Integer3Descriptor, Boolean1Descriptor, Boolean2Descriptor, Boolean3Descriptor}
        End Get
    End Property

    Private Shared ReadOnly Property AuditDateDescriptors As BusinessEntityPropertyDescriptor()
        Get
            Return {AuditDate1Descriptor, AuditDate2Descriptor, AuditDate3Descriptor}
        End Get
    End Property

    ''' <summary>
    ''' Codes are keyed by domain and code number and loaded in a data context, so that a reload
    ''' refreshes the code already known. The audit dates are stored as UTC.
    ''' </summary>
    Public Shared Shadows Function GetLoadBuilder(Of T As {CodeBase, New})(queryTimeout As Integer) As SqlLoadBuilderWithContext(Of T)
        Dim builder = BusinessEntityBaseWithSavePattern.GetLoadBuilder(Of T)(queryTimeout)
        Dim factory = builder.GetAndSetEntityFactory(Of Integer, Integer)(Function() New T, False)
        factory.UseDataContext = True
        factory.AddDataKeyElement(Of Integer)(DomainNumberDescriptor, Sub(k, v) k.Element1 = v).AddDataKeyElement(Of Integer)(CodeNumberDescriptor, Sub(k, v) k.Element2 = v)
        For Each descriptor In {DomainNumberDescriptor, CodeNumberDescriptor}.Concat(ValueDescriptors)
            builder.AddColumn(Of Object)(descriptor, Sub(c, v) c.SetValue(descriptor, v))
        Next
        For Each descriptor In AuditDateDescriptors
            builder.AddUtcDateColumn(descriptor, Sub(c, v) c.SetValue(descriptor, v))
        Next
        Return builder
    End Function

    Protected Overrides Function GetNewDataKey() As DataKey
        Dim key As New DataKey(Of Integer, Integer)
        key.Element1 = key.GetNewElement(DomainNumberDescriptor, DomainNumber)
        key.Element2 = key.GetNewElement(CodeNumberDescriptor, CodeNumber)
        Return key
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder = MyBase.GetSaveBuilder()
        builder.AddColumn(DomainNumberDescriptor, DomainNumber).IsPrimaryKeyColumn = True
        builder.AddColumn(CodeNumberDescriptor, CodeNumber).IsPrimaryKeyColumn = True
        For Each descriptor In ValueDescriptors
            builder.AddColumn(descriptor, GetValue(Of Object)(descriptor))
        Next
        For Each descriptor In AuditDateDescriptors
            builder.AddUtcDateColumn(descriptor, GetValue(Of Date?)(descriptor))
        Next
        Return builder
    End Function
End Class

''' <summary>
''' A group of option codes. A new domain holds only the codes added to it; a loaded one loads its
''' codes on the first GetCode.
''' </summary>
Public Class DomainBase(Of TCode As CodeBase)
    Inherits BusinessEntityBaseWithSavePattern

    Public Shared ReadOnly DomainNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DomainBase(Of TCode), Integer)(Function(d) d.DomainNumber)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DomainBase(Of TCode), String)(Function(d) d.Name)
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DomainBase(Of TCode), String)(Function(d) d.Description)
    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DomainBase(Of TCode), Boolean)(Function(d) d.Active)

    Private m_CodesLoaded As Boolean

    Public Property DomainNumber As Integer
    Public Property Name As String
    Public Property Description As String
    Public Property Active As Boolean
    Public ReadOnly Property Codes As New List(Of TCode)

    Public Shared Shadows Function GetLoadBuilder(Of T As {DomainBase(Of TCode), New})(queryTimeout As Integer) As SqlLoadBuilderWithContext(Of T)
        Dim builder = BusinessEntityBaseWithSavePattern.GetLoadBuilder(Of T)(queryTimeout)
        builder.GetAndSetEntityFactory(Of Integer)(Function() New T, False).AddDataKeyElement(Of Integer)(DomainNumberDescriptor, Sub(k, v) k.Element1 = v)
        builder.AddColumn(Of Integer)(DomainNumberDescriptor, Sub(d, v) d.DomainNumber = v)
        builder.AddColumn(Of String)(NameDescriptor, Sub(d, v) d.Name = v)
        builder.AddColumn(Of String)(DescriptionDescriptor, Sub(d, v) d.Description = v)
        builder.AddColumn(Of Boolean)(ActiveDescriptor, Sub(d, v) d.Active = v)
        Return builder
    End Function

    Public Function GetCode(codeNumber As Integer) As TCode
        SyncLock Codes
            If Not m_CodesLoaded AndAlso PersistenceState <> IPersistenceState.PersistenceStateEnum.IsNew Then
                Using connection = GetConnectivity().GetSqlConnection()
                    connection.Open()
                    Codes.AddRange(GetCodeLoadMethod()(New CodeLoadOptions With {.DomainNumber = DomainNumber, .CodeDatabaseTableName = GetCodeDatabaseTableName()}, connection, Nothing))
                End Using
                m_CodesLoaded = True
            End If
            Return Codes.FirstOrDefault(Function(c) c.CodeNumber = codeNumber)
        End SyncLock
    End Function

    Protected Overridable Function GetCodeDatabaseTableName() As String
        Return Nothing
    End Function

    Protected Overridable Function GetCodeLoadMethod() As Func(Of CodeLoadOptions, SqlConnection, SqlTransaction, IEnumerable(Of TCode))
        Return Nothing
    End Function

    Protected Overridable Function GetConnectivity() As ConnectivitySqlConnection
        Return Nothing
    End Function
End Class
