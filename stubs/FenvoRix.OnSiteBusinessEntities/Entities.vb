' Stand-in for FenvoRix.OnSiteBusinessEntities (the OnSite Companion entities, not to be had
' here): the OnSite bases and connectivity, users, codes and option codes, service providers and
' the link-table loader. Called members only, written from the OnSite Service entities' calls.
Imports System.Data.SqlClient

''' <summary>
''' The OnSite Companion database ("OnSite Connection") and the OnSite Service database that the
''' companion reaches too ("OnSite Service Connection"), both named in the host's config file.
''' </summary>
Public Class OnSiteConnectivity
    Public Const COMPANION_CONNECTION_NAME As String = "OnSite Connection"
    Public Const SERVICE_CONNECTION_NAME As String = "OnSite Service Connection"
    Public Const APPLICATION_NAME As String = "OnSite Companion"

    Public ReadOnly Property Companion As New ConnectivitySqlConnection(COMPANION_CONNECTION_NAME, APPLICATION_NAME)
    Public ReadOnly Property OnSiteService As New ConnectivitySqlConnection(SERVICE_CONNECTION_NAME, APPLICATION_NAME)

    Public ReadOnly Property IsOnline As Boolean
        Get
            Return Companion.IsInitialised
        End Get
    End Property

    Public Function GetSqlConnection() As SqlConnection
        Return Companion.GetSqlConnection()
    End Function
End Class

Public Class OnSiteBusinessEntityBase
    Inherits BusinessEntityBaseWithSavePattern

    Public Shared ReadOnly Property Connectivity As New OnSiteConnectivity

    ''' <summary>Creates the stand-in's companion tables (CompanionSchema.sql) unless they stand already.</summary>
    Public Shared Sub CreateCompanionSchema(sqlConn As SqlConnection)
        If SqlHelper.Scalar("SELECT OBJECT_ID(N'[dbo].[User]', 'U')", sqlConn, Nothing) IsNot DBNull.Value Then Return
        Using reader As New IO.StreamReader(GetType(OnSiteBusinessEntityBase).Assembly.GetManifestResourceStream("CompanionSchema.sql"))
            For Each statement In reader.ReadToEnd().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) Not l.StartsWith("--"))
                SqlHelper.Execute(statement, sqlConn, Nothing)
            Next
        End Using
    End Sub

    ''' <summary>The rows of a companion query, over a connection of its own.</summary>
    Friend Shared Function Query(Of T)(sql As String, read As Func(Of IDataRecord, T), Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing, Optional values As IList(Of Object) = Nothing) As List(Of T)
        If sqlConn Is Nothing Then
            Using connection = Connectivity.GetSqlConnection()
                connection.Open()
                Return Query(sql, read, connection, Nothing, values)
            End Using
        End If
        Dim result As New List(Of T)
        Using cmd = SqlHelper.CreateCommand(sql, sqlConn, sqlTrans, values)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    result.Add(read(reader))
                End While
            End Using
        End Using
        Return result
    End Function
End Class

Public Class OnSiteBusinessEntityBaseWithSavePattern
    Inherits OnSiteBusinessEntityBase

    Public Shared Function GetLoadBuilder3G(Of T As BusinessEntityBase)() As SqlLoadBuilderWithContext(Of T)
        Return GetLoadBuilder(Of T)()
    End Function
End Class

Public Enum PermissionCodeEnum
    EditReportEmailer
End Enum

''' <summary>An OnSite Companion user.</summary>
Public Class User
    Public Property UserID As Guid
    Public Property FullName As String
    Public Property WorkEmail As String

    ''' <summary>Every user of the companion database, read afresh.</summary>
    Public Shared ReadOnly Property AllUsers As IEnumerable(Of User)
        Get
            Return OnSiteBusinessEntityBase.Query("SELECT [UserID], [FullName], [WorkEmail] FROM [dbo].[User]",
                                                  Function(r) New User With {.UserID = r.GetGuid(0), .FullName = TryCast(r(1), String), .WorkEmail = TryCast(r(2), String)})
        End Get
    End Property
End Class

''' <summary>A service provider; only the statutory requirements override is described here.</summary>
Public Class ServiceProvider
    Public Shared ReadOnly OverrideRequirementsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ServiceProvider, Boolean)(Function(s) s.OverrideRequirements)
    Public Shared ReadOnly OverrideRequirementsUntilDateDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of ServiceProvider, Date?)(Function(s) s.OverrideRequirementsUntilDate)

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property OverrideRequirements As Boolean
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime)>
    Public Property OverrideRequirementsUntilDate As Date?
End Class

Public Enum BusinessDomainPropertyDataTypeEnum
    TextValue
End Enum

''' <summary>
''' An OnSite Companion option code. Its named text properties live beside the service
''' database's codes, in CodeProperty.
''' </summary>
Public Class Code
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    Public Enum PropertyNames
        Text1
        Text2
    End Enum

    Public Property DomainNumber As Integer
    Public Property CodeNumber As Integer
    Public Property Name As String
    Public ReadOnly Property Properties As New Dictionary(Of PropertyNames, String)
    Public Shared ReadOnly Date1Descriptor As New BusinessEntityPropertyDescriptor("Date1", SqlDbType.DateTime)
    Private m_Date1 As Date?

    Public Property Date1 As Date?
        Get
            Return m_Date1
        End Get
        Set(value As Date?)
            m_Date1 = value
            OnPropertyChanged(Date1Descriptor)
        End Set
    End Property

    Public Shared ReadOnly DomainNumberDescriptor As New BusinessEntityPropertyDescriptor("DomainNumber", SqlDbType.Int)
    Public Shared ReadOnly CodeNumberDescriptor As New BusinessEntityPropertyDescriptor("CodeNumber", SqlDbType.Int)
    Public Shared ReadOnly NameDescriptor As New BusinessEntityPropertyDescriptor("Name", SqlDbType.NVarChar)

    ''' <summary>The companion code of that domain and number, or Nothing.</summary>
    Public Shared Function Load(domainNumber As Integer, codeNumber As Integer, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Code
        Dim builder = GetLoadBuilder(Of Code)()
        builder.DatabaseTable = "Code"
        builder.GetAndSetEntityFactory(Of Integer, Integer)(Function() New Code, False).
            AddDataKeyElement(Of Integer)(DomainNumberDescriptor, Sub(k, v) k.Element1 = v).AddDataKeyElement(Of Integer)(CodeNumberDescriptor, Sub(k, v) k.Element2 = v)
        builder.AddColumn(Of Integer)(DomainNumberDescriptor, Sub(c, v) c.DomainNumber = v)
        builder.AddColumn(Of Integer)(CodeNumberDescriptor, Sub(c, v) c.CodeNumber = v)
        builder.AddColumn(Of String)(NameDescriptor, Sub(c, v) c.Name = v)
        builder.AddColumn(Of Date?)(Date1Descriptor, Sub(c, v) c.m_Date1 = v)
        builder.WhereBuilder.Where(DomainNumberDescriptor, Op.Equals, domainNumber).Where(CodeNumberDescriptor, Op.Equals, codeNumber)
        Return builder.Load(sqlConn, sqlTrans).FirstOrDefault()
    End Function

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return "Code"
        End Get
    End Property

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder = MyBase.GetSaveBuilder()
        builder.AddColumn(DomainNumberDescriptor, DomainNumber).IsPrimaryKeyColumn = True
        builder.AddColumn(CodeNumberDescriptor, CodeNumber).IsPrimaryKeyColumn = True
        builder.AddColumn(NameDescriptor, Name)
        builder.AddColumn(Date1Descriptor, Date1)
        Return builder
    End Function

    ''' <summary>Inserts a new code or updates a changed one; EndSaveEntity accepts the save.</summary>
    Public Function Save(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Integer
        Return SaveEntity(sqlConn, sqlTrans)
    End Function
End Class

Public NotInheritable Class BusinessEntityOptions
    Private Sub New()
    End Sub

    ''' <summary>The option code with its property values, read from the OnSite Service database.</summary>
    Public Shared Function GetOptionsCode(situationAwareServiceProvider As IServiceProvider, domain As Integer, code As Integer) As Code
        Using connection = OnSiteBusinessEntityBase.Connectivity.OnSiteService.GetSqlConnection()
            connection.Open()
            Dim name = SqlHelper.Scalar("SELECT [Name] FROM [dbo].[Code] WHERE [DomainNumber] = @p0 AND [CodeNumber] = @p1", connection, Nothing, New Object() {domain, code})
            If name Is Nothing Then Return Nothing
            Dim result As New Code With {.DomainNumber = domain, .CodeNumber = code, .Name = CStr(name)}
            If OptionCodeStore.PropertyTableExists(connection, Nothing) Then
                For Each row In OnSiteBusinessEntityBase.Query("SELECT [PropertyName], [Value] FROM [dbo].[CodeProperty] WHERE [DomainNumber] = @p0 AND [CodeNumber] = @p1",
                                                               Function(r) Tuple.Create(r.GetString(0), TryCast(r(1), String)), connection, Nothing, New Object() {domain, code})
                    result.Properties([Enum].Parse(GetType(Code.PropertyNames), row.Item1)) = row.Item2
                Next
            End If
            Return result
        End Using
    End Function
End Class

''' <summary>Ensures that an option code and its named properties exist in the service database.</summary>
Public Module OptionCodeStore
    Friend Function PropertyTableExists(sqlConn As SqlConnection, sqlTrans As SqlTransaction) As Boolean
        Return SqlHelper.Scalar("SELECT OBJECT_ID(N'[dbo].[CodeProperty]', 'U')", sqlConn, sqlTrans) IsNot DBNull.Value
    End Function

    Public Sub EnsureOptionCodeExists(serviceSqlConn As SqlConnection, situationAwareServiceProvider As IServiceProvider, domain As Integer, code As Integer, name As String, serviceSqlTrans As SqlTransaction)
        Dim key = New Object() {domain, code, name}
        If SqlHelper.Exists("SELECT NULL FROM [dbo].[Code] WHERE [DomainNumber] = @p0 AND [CodeNumber] = @p1", serviceSqlConn, serviceSqlTrans, key) Then Return
        SqlHelper.Execute("INSERT INTO [dbo].[Code] ([DomainNumber], [CodeNumber], [Name]) VALUES (@p0, @p1, @p2)", serviceSqlConn, serviceSqlTrans, key)
    End Sub

    Public Sub EnsureOptionCodePropertyExists(serviceSqlConn As SqlConnection, situationAwareServiceProvider As IServiceProvider, domain As Integer, code As Integer,
                                              propertyName As Code.PropertyNames, name As String, description As String, defaultValue As String,
                                              dataType As BusinessDomainPropertyDataTypeEnum, serviceSqlTrans As SqlTransaction)
        If Not PropertyTableExists(serviceSqlConn, serviceSqlTrans) Then
            SqlHelper.Execute("CREATE TABLE [dbo].[CodeProperty] ([DomainNumber] int NOT NULL, [CodeNumber] int NOT NULL, [PropertyName] nvarchar(50) NOT NULL, [Name] nvarchar(100) NOT NULL, " &
                              "[Description] nvarchar(max) NULL, [DataType] int NOT NULL, [Value] nvarchar(max) NULL, CONSTRAINT [PK_CodeProperty] PRIMARY KEY ([DomainNumber], [CodeNumber], [PropertyName]))",
                              serviceSqlConn, serviceSqlTrans)
        End If
        Dim values = New Object() {domain, code, propertyName.ToString(), name, description, CInt(dataType), defaultValue}
        If SqlHelper.Exists("SELECT NULL FROM [dbo].[CodeProperty] WHERE [DomainNumber] = @p0 AND [CodeNumber] = @p1 AND [PropertyName] = @p2", serviceSqlConn, serviceSqlTrans, values) Then Return
        SqlHelper.Execute("INSERT INTO [dbo].[CodeProperty] ([DomainNumber], [CodeNumber], [PropertyName], [Name], [Description], [DataType], [Value]) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                          serviceSqlConn, serviceSqlTrans, values)
    End Sub
End Module

Public Module CreateOnSiteSqlLoadBuilder
    ''' <summary>
    ''' Loads the rows of a link table: one column picks the entity a row belongs to, the others
    ''' are handed to their setters.
    ''' </summary>
    Public Class NewOnSiteSqlLoadBuilder(Of T)
        Private m_ConstructorColumn As BusinessEntityPropertyDescriptor
        Private m_Constructor As Func(Of Object, T)
        Private ReadOnly m_Columns As New List(Of Tuple(Of BusinessEntityPropertyDescriptor, Action(Of T, Object)))

        Public Property SqlTable As String
        Public Property EndLoadEntity As Boolean = True
        Public Property BeginLoadEntity As Boolean = True

        Public Sub SetBusinessEntityConstructorFunction(Of TKey)(descriptor As BusinessEntityPropertyDescriptor, constructor As Func(Of TKey, T))
            m_ConstructorColumn = descriptor
            m_Constructor = Function(v) constructor(CType(v, TKey))
        End Sub

        Public Function AddColumn(Of TValue)(descriptor As BusinessEntityPropertyDescriptor, setter As Action(Of T, TValue)) As NewOnSiteSqlLoadBuilder(Of T)
            m_Columns.Add(Tuple.Create(Of BusinessEntityPropertyDescriptor, Action(Of T, Object))(descriptor, Sub(e, v) setter(e, CType(v, TValue))))
            Return Me
        End Function

        Public Function Load(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of T)
            Dim columns = {m_ConstructorColumn}.Concat(m_Columns.Select(Function(c) c.Item1)).Select(Function(d) $"[{d.DatabaseColumnName}]")
            Return OnSiteBusinessEntityBase.Query($"SELECT {String.Join(", ", columns)} FROM [{SqlTable}]",
                                                  Function(r)
                                                      Dim entity = m_Constructor(r.GetValue(0))
                                                      For i = 0 To m_Columns.Count - 1
                                                          m_Columns(i).Item2.Invoke(entity, If(r.IsDBNull(i + 1), Nothing, r.GetValue(i + 1)))
                                                      Next
                                                      Return entity
                                                  End Function, sqlConn, sqlTrans)
        End Function
    End Class
End Module
