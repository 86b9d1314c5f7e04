' Maps rows of the Code table to OnSiteServiceCode entities on top of CodeBase. Load queries that
' table and, when load options are given, narrows the query by joining a filter table that the
' options create and fill. ReloadFromDatabase reuses Load with options naming this entity's own
' domain and code numbers. IsPropertyUsedInClass declares which generic code columns the class
' uses.
Imports FenvoRix.Foundation

Public Class OnSiteServiceCode
    Inherits CodeBase

    ''' <summary>
    ''' Table name of the OnSiteServiceCode in the database.
    ''' </summary>
    ''' <remarks>This name can be overriden in the framework's configuration file.</remarks>
    Public Const ONSITE_SERVICE_CODE_DATABASE_TABLE As String = "Code"

    #Region " Database Related Methods "

    Protected Overrides ReadOnly Property DatabaseTableName As String
      Get
        Return ONSITE_SERVICE_CODE_DATABASE_TABLE
      End Get
    End Property

    ''' <summary>
    ''' Loads all OnSiteServiceCode from the database
    ''' </summary>
    ''' <param name="sqlConn">The open connection to database</param>
    ''' <param name="sqlTrans">If inside a transaction, pass the transaction adding the Code. Null if not.</param>
    Public Overloads Shared Function Load(sqlConn As SqlClient.SqlConnection, Optional sqlTrans As SqlClient.SqlTransaction = Nothing, Optional loadOptions As CodeLoadOptions = Nothing) As List(Of OnSiteServiceCode)
        ' The query timeout comes from the shared connectivity settings, not from a parameter.
        Dim loadBuilder As SqlLoadBuilderWithContext(Of OnSiteServiceCode) = GetLoadBuilder(Of OnSiteServiceCode)(OnSiteServiceBusinessEntityBase.Connectivity.QueryTimeout)
        loadBuilder.DatabaseTable = ONSITE_SERVICE_CODE_DATABASE_TABLE

        If loadOptions IsNot Nothing Then
            ' The filter table must exist before the join text is attached; if the options did not
            ' create one, no join is added and every code row is loaded.
            loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)
            If loadOptions.WasFilterTableCreated Then
                ' The placeholders are swapped for the filter table name, the table alias and the
                ' real column names, so a code row is kept only if its domain number and code
                ' number pair appears in the filter table.
                Dim sb As Text.StringBuilder = New Text.StringBuilder(56)
                sb.Append("INNER JOIN <FilterTable> ft ON <TableAlias>.<DomainNumber> = ft.<DomainNumber> AND ")
                sb.Append("                               <TableAlias>.<CodeNumber> = ft.<CodeNumber>")
                sb.Replace("<FilterTable>", loadOptions.FilterTableName)
                sb.Replace("<TableAlias>", loadBuilder.DatabaseTableAlias)
                sb.Replace("<DomainNumber>", CodeBase.DomainNumberDescriptor.DatabaseColumnName)
                sb.Replace("<CodeNumber>", CodeBase.CodeNumberDescriptor.DatabaseColumnName)
                loadBuilder.DatabaseTableJoinQuery = sb.ToString
            End If
        End If

        Return loadBuilder.Load(sqlConn, sqlTrans)
    End Function

    Public Overrides Sub ReloadFromDatabase(Optional sqlconn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
        If sqlconn Is Nothing Then
            ' With no connection supplied, a new one is opened and the method calls itself with
            ' it, so the Else branch does the work; the connection is disposed afterwards.
            Using newSqlConn As SqlClient.SqlConnection = OnSiteServiceBusinessEntityBase.Connectivity.OnSiteService.GetSqlConnection()
                newSqlConn.Open()
                ReloadFromDatabase(newSqlConn, Nothing)
            End Using
        Else
            ' Filters on this entity's CodeNumber and DomainNumber and passes the table name, so
            ' the options build their filter against the Code table.
            Load(sqlconn, sqlTrans, New CodeLoadOptions() With {.CodeNumber = CodeNumber, .DomainNumber = DomainNumber, .CodeDatabaseTableName = DatabaseTableName})
        End If

    End Sub
    #End Region

    ''' <summary>
    ''' Some Code keys are used in the OnSite Service class.
    ''' For those keys, the property will return True.
    ''' </summary>
    <CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1308:NormalizeStringsToUppercase")>
    Protected Shared Shadows Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean

        ' Fourteen generic columns count as used whatever the intent: String1 to String5, Integer1
        ' to Integer3, Boolean1 to Boolean3 and AuditDate1 to AuditDate3. Matching is by reference
        ' to the CodeBase descriptor objects.
        If propertyDescriptor Is CodeBase.String1Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.String2Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.String3Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.String4Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.String5Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.Integer1Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.Integer2Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.Integer3Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.Boolean1Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.Boolean2Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.Boolean3Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.AuditDate1Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.AuditDate2Descriptor Then
            Return True
        ElseIf propertyDescriptor Is CodeBase.AuditDate3Descriptor Then
            Return True
        End If

        ' Any other descriptor gets the base class answer.
        Return CodeBase.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function


End Class
