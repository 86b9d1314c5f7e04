' Maps rows of the Domain table to OnSiteServiceDomain entities whose codes are OnSiteServiceCode.
' It supplies DomainBase with the code table name, a code loader and the connection to use.
Imports FenvoRix.Foundation

Public Class OnSiteServiceDomain
    Inherits DomainBase(Of OnSiteServiceCode)

    Public Const ONSITE_SERVICE_DOMAIN_DATABASE_TABLE As String = "Domain"

    #Region " Database Related Methods "
    Protected Overrides ReadOnly Property DatabaseTableName As String
      Get
        Return ONSITE_SERVICE_DOMAIN_DATABASE_TABLE
      End Get
    End Property
    ''' <summary>
    ''' Returns the code class's own table constant, so domain and code refer to one table name.
    ''' </summary>
    Protected Overrides Function GetCodeDatabaseTableName() As String
      Return OnSiteServiceCode.ONSITE_SERVICE_CODE_DATABASE_TABLE
    End Function

    Public Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of OnSiteServiceDomain)
        Dim loadBuilder As SqlLoadBuilderWithContext(Of OnSiteServiceDomain) = GetLoadBuilder(Of OnSiteServiceDomain)(OnSiteServiceBusinessEntityBase.Connectivity.QueryTimeout)
        loadBuilder.DatabaseTable = ONSITE_SERVICE_DOMAIN_DATABASE_TABLE
        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function
    #End Region

    Protected Overrides Function GetCodeLoadMethod() As Func(Of CodeLoadOptions, System.Data.SqlClient.SqlConnection, System.Data.SqlClient.SqlTransaction, IEnumerable(Of OnSiteServiceCode))
        ' Reorders the base's (options, connection, transaction) arguments into the (connection,
        ' transaction, options) order that OnSiteServiceCode.Load takes.
        Return Function(loadOptions As CodeLoadOptions, sqlcon As SqlClient.SqlConnection, sqltrans As SqlClient.SqlTransaction) OnSiteServiceCode.Load(sqlcon, sqltrans, loadOptions)
    End Function

    Protected Overrides Function GetConnectivity() As ConnectivitySqlConnection
        Return OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService
    End Function

End Class
