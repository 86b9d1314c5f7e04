Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.Threading
Imports FenvoRix.Foundation
Imports FenvoRix.Foundation.DatabaseSchemaManagement
Imports FenvoRix.OnSiteBusinessEntities

''' <summary>
''' Base class for OnSiteService Business Entities. This provides system level options, not 
''' user level options. This meand data base connectivity and the translation of codes into
''' names that can be displayed on the user interface. It seems OK to put the code here rather
''' than in the library for the user interface, because it is not sensible to have program logic
''' in the user interface. OK, if we display a code to the user we may put together a string
''' which contains a code with code-V mnemonic so when we translate via a look up we can sense
''' if we have a valid code, but convert it into a name that canot be distinguished. This need
''' to be done in the thoughts of a user. My decision is to define further function in the code
''' to name look up to sense and handle this. It remains to be seen whether this is a good decision.
''' </summary>
Public Class OnSiteServiceBusinessEntityBase
    Inherits BusinessEntityBaseWithSavePattern



#Region "Connectivity"


    Public Class OnSiteServiceConnectivity
#Region "Declarations"
        Public Const DEFAULT_APPLICATION_NAME As String = "OnSite Service Application"
        Private Const DEFAULT_CONNECTION_NAME As String = "OnSite Service Connection"
#End Region
#Region "Properties"
        Private _OnSiteService As ConnectivitySqlConnection
        Public ReadOnly Property OnSiteService As ConnectivitySqlConnection
            Get
                If _OnSiteService Is Nothing Then
                    _OnSiteService = New ConnectivitySqlConnection(DEFAULT_CONNECTION_NAME, DEFAULT_APPLICATION_NAME)
                End If
                Return _OnSiteService
            End Get
        End Property

        ''' <summary>
        ''' Use this as a timeout value on an sql command, rather than passing a timeout value to connectivity
        ''' </summary>
        ''' <returns></returns>
        Public Property QueryTimeout As Integer = 30

        Public ReadOnly Property IsOnSiteServiceAvailable() As Boolean
            Get
                ' Both this connection's initialisation and the shared foundation connectivity
                ' being online are required.
                Return Me.OnSiteService.IsInitialised And OnSiteBusinessEntityBase.Connectivity.IsOnline
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Perform two basic long term tests on the database. firstly that the schema version of 
        ''' the database is okay and secondly that the database and program version do not carry a mismatch
        ''' </summary>
        ''' <returns></returns>
        Public Function DoOnSiteServiceDatabaseAndProgramVersionMatch() As DatabaseSchemaMismatchEnum
            ' A fresh connection is opened for the check and disposed when the result is
            ' returned.
            Using Connection As SqlConnection = OnSiteService.GetSqlConnection
                Connection.Open()
                Return OnSiteServiceDatabaseSchemaManagement.Instance().GetDatabaseSchemaVersionMatch(Connection)
            End Using
        End Function
    End Class
#End Region

#Region "Cached Data - that should be changed infrequently"

    Public Shared ReadOnly Property Connectivity As OnSiteServiceConnectivity
        Get
            If s_Connectivity Is Nothing Then
                s_Connectivity = New OnSiteServiceConnectivity()
            End If
            Return s_Connectivity
        End Get
    End Property
    Public Shared Function Options() As OnSiteServiceBusinessEntityBaseOptions
        ' A Static local is created on the first call and the same options object is returned
        ' afterwards.
        Static s_Options As New OnSiteServiceBusinessEntityBaseOptions()
        Return s_Options
    End Function
    Public Class OnSiteServiceBusinessEntityBaseOptions
        Inherits Foundation.BusinessEntityBase.BusinessEntityBaseOptions

#Region "Domain and Code - This can be used for Enums"

        Private Shared s_DomainCache As List(Of OnSiteServiceDomain)
        ''' <summary>
        ''' As a structure, the key compares by its two field values, so separate instances with
        ''' the same numbers find the same entry.
        ''' </summary>
        Private Structure CodeCacheKey
            Property DomainNumber As OnSiteServiceDomainEnum
            Property CodeNumber As Integer
        End Structure
        Private Shared s_CodeCache As ConcurrentDictionary(Of CodeCacheKey, OnSiteServiceCode)
        ''' <summary>
        ''' Only the database-backed caches are cleared. The next lookup reloads them, and the
        ''' dummy caches are kept.
        ''' </summary>
        Public Overrides Sub InvalidatePersistedData()
            s_DomainCache = Nothing
            s_CodeCache = Nothing
            MyBase.InvalidatePersistedData()
        End Sub
        Public Shared Function GetCode(ByVal domainNumber As OnSiteServiceDomainEnum, ByVal codeNumber As Integer) As OnSiteServiceCode
            ' Dummy codes go into their own cache, never this one, so real codes are read once
            ' the connection is initialised.
            If Not OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService.IsInitialised Then
                Return GetDummyCode(domainNumber, codeNumber)
            End If
            Dim Key As New CodeCacheKey With {.DomainNumber = domainNumber, .CodeNumber = codeNumber}
            Dim Code As OnSiteServiceCode = Nothing
            ' CompareExchange installs a dictionary only if none is set yet, so concurrent
            ' first callers all end up using the same cache.
            If s_CodeCache Is Nothing Then Interlocked.CompareExchange(s_CodeCache, New ConcurrentDictionary(Of CodeCacheKey, OnSiteServiceCode), Nothing)
            If s_CodeCache.TryGetValue(Key, Code) Then Return Code
            Code = GetDomain(domainNumber).GetCode(codeNumber)
            s_CodeCache.TryAdd(Key, Code)
            Return Code
        End Function
        Protected Shared Function GetDomain(ByVal domainNumber As OnSiteServiceDomainEnum) As OnSiteServiceDomain
            If Not OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService.IsInitialised Then
                Return GetDummyDomain(domainNumber)
            End If
            If s_DomainCache Is Nothing Then
                Using Connection As SqlConnection = OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService.GetSqlConnection
                    Connection.Open()
                    ' Every thread that sees an empty cache loads the domains, but only the
                    ' first loaded list is stored. The others are discarded.
                    Interlocked.CompareExchange(s_DomainCache, OnSiteServiceDomain.Load(Connection, Nothing), Nothing)
                End Using
            End If
            ' The list is indexed by position, so the loaded domains must sit at the index
            ' equal to their enum value.
            Return s_DomainCache(domainNumber)
        End Function
        Private Overloads Shared Function GetDummyCode(domainNumber As OnSiteServiceDomainEnum, codeNumber As Integer) As OnSiteServiceCode
            Static s_DummyCodeCache As ConcurrentDictionary(Of CodeCacheKey, OnSiteServiceCode)
            Dim DummyCode As OnSiteServiceCode = Nothing
            Dim Key As New CodeCacheKey With {.DomainNumber = domainNumber, .CodeNumber = codeNumber}
            If s_DummyCodeCache Is Nothing Then Interlocked.CompareExchange(s_DummyCodeCache, New ConcurrentDictionary(Of CodeCacheKey, OnSiteServiceCode), Nothing)
            If s_DummyCodeCache.TryGetValue(Key, DummyCode) Then Return DummyCode
            Dim Domain = GetDummyDomain(domainNumber)
            ' TryAdd decides the single thread that also appends the new code to the domain.
            ' Reading the entry back makes every caller get the same instance, including a
            ' thread that lost the race.
            Dim Added = s_DummyCodeCache.TryAdd(Key, New OnSiteServiceCode With {.DomainNumber = domainNumber, .CodeNumber = codeNumber})
            DummyCode = s_DummyCodeCache(Key)
            If Added Then
                ' The dummy domain's Codes list is shared between threads, so additions to it
                ' are serialised on the domain object.
                SyncLock Domain
                    Domain.Codes.Add(DummyCode)
                End SyncLock
            End If
            Return DummyCode
        End Function
        Private Shared Function GetDummyDomain(ByVal domainNumber As OnSiteServiceDomainEnum) As OnSiteServiceDomain
            Static s_DummyDomainCache As ConcurrentDictionary(Of OnSiteServiceDomainEnum, OnSiteServiceDomain)
            If s_DummyDomainCache Is Nothing Then Interlocked.CompareExchange(s_DummyDomainCache, New ConcurrentDictionary(Of OnSiteServiceDomainEnum, OnSiteServiceDomain), Nothing)
            ' Each enum value gets one dummy domain, marked active, whose description is
            ' derived from the enum name.
            If Not s_DummyDomainCache.ContainsKey(domainNumber) Then
                s_DummyDomainCache.TryAdd(domainNumber, New OnSiteServiceDomain With {.DomainNumber = domainNumber, .Description = "Dummy " & domainNumber.ToString.ToSpaceSeperatedPascalCaseString, .Name = "Dummy Domain", .Active = True})
            End If
            Return s_DummyDomainCache(domainNumber)
        End Function
#End Region

#Region "Source the data for the Email Options"

        Public ReadOnly Property SmtpDetails() As OssSmtpEmail.OssSmtpDetails
            Get
                ' A null port means 25 and a null SSL flag means off. Host, user name and
                ' password come from String1, String4 and String5.
                Dim code = EmailOptionsCode
                Return New OssSmtpEmail.OssSmtpDetails() With {.Host = code.String1, .SmtpUserName = code.String4, .SmtpPassword = code.String5, .EnableSsl = code.Boolean1.GetValueOrDefault, .PortNumber = If(code.Integer1, 25)}.GetSelf
            End Get
        End Property

        Public ReadOnly Property FromEmailAddress() As String
            Get
                Return EmailOptionsCode.String2
            End Get
        End Property

        Public ReadOnly Property FromName() As String
            Get
                Return EmailOptionsCode.String3
            End Get
        End Property

        ''' <summary>
        ''' Code 2 of the General domain holds the outgoing mail settings. While offline it is a
        ''' dummy code with no values set.
        ''' </summary>
        Public ReadOnly Property EmailOptionsCode As OnSiteServiceCode
            Get
                Return GetCode(OnSiteServiceDomainEnum.General, OnSiteServiceGeneralDomainEnum.EmailOptions)
            End Get
        End Property

#End Region

#Region "Field access for the logging options"

        Public ReadOnly Property ShouldWriteWarningEntries As Boolean
            Get
                ' Code 0 of the General domain holds the logging switches: Boolean2 for
                ' warnings and Boolean1 for trace. Null means do not write.
                Return GetCode(OnSiteServiceDomainEnum.General, OnSiteServiceGeneralDomainEnum.LoggingTraceWarnings).Boolean2.GetValueOrDefault
            End Get
        End Property

        Public ReadOnly Property ShouldWriteTraceEntries As Boolean
            Get
                Return GetCode(OnSiteServiceDomainEnum.General, OnSiteServiceGeneralDomainEnum.LoggingTraceWarnings).Boolean1.GetValueOrDefault
            End Get
        End Property

#End Region
    End Class

    Private Shared s_Connectivity As OnSiteServiceConnectivity

#End Region


End Class
