' Maps one row of the Instance table to an entity with change-tracked properties, and builds the
' SQL used to save and load it. Each setter normalises its value, skips unchanged values, and
' raises OnPropertyChanged with the matching shared descriptor so the base class can see edits.
' Saving goes through GetSaveBuilder, which adds every column to the base builder with InstanceID
' as the primary key. Loading goes through Load and GetLoadBuilder, which create entities, fill
' the data key from the InstanceID column and push the other columns through the property setters.
' InstanceID is resolved lazily, either from the data key or as a new Guid.
Option Explicit On
Option Strict On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities


''' <summary>
''' A class representing a physical instance of an OnSite installation.
''' </summary>
Public Class Instance
    Inherits OnSiteBusinessEntityBaseWithSavePattern

    ''' <summary>
    ''' Shared by DatabaseTableName and GetLoadBuilder, so saving and loading use the same table.
    ''' </summary>
    Public Const INSTANCE_DATABASE_TABLE_NAME As String = "Instance"

    ''' <summary>
    ''' Nullable so the getter can tell an unresolved ID from a resolved one; once it is set, it is
    ''' never reassigned.
    ''' </summary>
    Private m_InstanceID As Guid?
    Private m_Code As String
    Private m_Description As String
    Private m_EmailLogFile As Boolean
    Private m_EmailLogFileRequestedBy As String
    Private m_EmailLogFileRequestedOnUTC As DateTime

    ''' <summary>
    ''' Each descriptor is built once per type from a property lambda, and the same object serves as
    ''' the key for change notification, save columns and load columns.
    ''' </summary>
    Public Shared ReadOnly InstanceIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Instance, Guid)(Function(a) a.InstanceID)
    Public Shared ReadOnly CodeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Instance, String)(Function(x) x.Code)
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Instance, String)(Function(x) x.Description)
    Public Shared ReadOnly EmailLogFileDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Instance, Boolean)(Function(x) x.EmailLogFile)
    Public Shared ReadOnly EmailLogFileRequestedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Instance, String)(Function(x) x.EmailLogFileRequestedBy)
    Public Shared ReadOnly EmailLogFileRequestedOnUTCDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of Instance, DateTime)(Function(x) x.EmailLogFileRequestedOnUTC)

    Public Sub New()
        ' Default constructor.
    End Sub

    ''' <summary>
    ''' The key has a single Guid element taken from InstanceID, and reading that property resolves
    ''' the ID if it has not been resolved yet.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim result As New DataKey(Of Guid)
        result.Element1 = result.GetNewElement(InstanceIDDescriptor, Me.InstanceID)
        Return result
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)> _
    Public ReadOnly Property InstanceID As Guid
        Get
            ' An entity with an initialised data key, such as one filled by the load builder,
            ' takes its ID from Element1; otherwise it gets a fresh Guid. The result is cached, so
            ' later reads return the same value.
            If Not m_InstanceID.HasValue Then
                m_InstanceID = If(IsDataKeyInitialised(), GetDataKey(Of Guid).Element1.Value, Guid.NewGuid)
            End If
            Return m_InstanceID.Value
        End Get
    End Property

    ''' <summary>
    ''' The code the uniqiuely identifies this instance.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=False, MaxLength:=50)> _
    Public Property Code As String
        Get
            Return m_Code
        End Get
        Set(ByVal value As String)
            ' Only non-empty values are trimmed, so Nothing stays Nothing and "" stays "". For
            ' example, "  ABC " becomes "ABC", and if m_Code is already "ABC" no change is raised.
            If (Not String.IsNullOrEmpty(value)) Then value = value.Trim
            ' String.Equals here is ordinal and case-sensitive, so changing "abc" to "ABC" counts
            ' as a change.
            If (Not String.Equals(value, m_Code)) Then
                m_Code = value
                OnPropertyChanged(CodeDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' A more detailed description of the instance.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=False, MaxLength:=250)> _
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(ByVal value As String)
            If (Not String.IsNullOrEmpty(value)) Then value = value.Trim
            If (Not String.Equals(value, m_Description)) Then
                m_Description = value
                OnPropertyChanged(DescriptionDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' When set to true, this instructs the service to email the current log file (completed days).
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=False)> _
    Public Property EmailLogFile As Boolean
        Get
            Return m_EmailLogFile
        End Get
        Set(ByVal value As Boolean)
            ' Boxed values are compared, so setting the current value again raises no change.
            If (Not Object.Equals(value, m_EmailLogFile)) Then
                m_EmailLogFile = value
                OnPropertyChanged(EmailLogFileDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The username who requested the most recent log file to be emailed.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, MaxLength:=50)> _
    Public Property EmailLogFileRequestedBy As String
        Get
            Return m_EmailLogFileRequestedBy
        End Get
        Set(ByVal value As String)
            If (Not String.IsNullOrEmpty(value)) Then value = value.Trim
            If (Not String.Equals(value, m_EmailLogFileRequestedBy)) Then
                m_EmailLogFileRequestedBy = value
                OnPropertyChanged(EmailLogFileRequestedByDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The datetime (UTC) when the most recent log file was requested.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)> _
    Public Property EmailLogFileRequestedOnUTC As DateTime
        Get
            Return m_EmailLogFileRequestedOnUTC
        End Get
        Set(ByVal value As DateTime)
            ' DateTime.Equals compares ticks only, so a value that differs only in Kind is not
            ' treated as a change.
            If (Not DateTime.Equals(value, m_EmailLogFileRequestedOnUTC)) Then
                m_EmailLogFileRequestedOnUTC = value
                OnPropertyChanged(EmailLogFileRequestedOnUTCDescriptor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Check if the given instance code matches the one for this instance.
    ''' </summary>
    ''' <param name="instanceCodeToCheck">Instance code to check</param>
    ''' <returns>True if the instance codes are a match</returns>
    Public Function DoesInstanceCodeMatch(ByVal instanceCodeToCheck As String) As Boolean
        ' The comparison is culture-aware and ignores case, and Nothing matches only Nothing. The
        ' argument is not trimmed, so " abc" does not match a stored "ABC".
        Return String.Equals(instanceCodeToCheck, Me.Code, StringComparison.CurrentCultureIgnoreCase)
    End Function

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return INSTANCE_DATABASE_TABLE_NAME
        End Get
    End Property

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder As SqlBuilder = MyBase.GetSaveBuilder

        ' This flags the key column, which the builder uses to identify the row.
        builder.AddColumn(InstanceIDDescriptor, InstanceID).IsPrimaryKeyColumn = True
        builder.AddColumn(CodeDescriptor, Code)
        builder.AddColumn(DescriptionDescriptor, Description)
        builder.AddColumn(EmailLogFileDescriptor, EmailLogFile)
        builder.AddColumn(EmailLogFileRequestedByDescriptor, EmailLogFileRequestedBy)
        ' DateTime.MinValue, the field's default when no request has been made, is written as
        ' NULL, in line with the column's IsNullable:=True.
        builder.AddColumn(EmailLogFileRequestedOnUTCDescriptor, EmailLogFileRequestedOnUTC).SaveDateTimeMinValueAsNull = True

        Return builder.GetSelf
    End Function

    ''' <summary>
    ''' Every row of the table is loaded, with no filter applied here, and sqlTrans may be omitted
    ''' to run outside a transaction.
    ''' </summary>
    Public Shared Function Load(ByVal sqlConn As SqlConnection, Optional ByVal sqlTrans As SqlTransaction = Nothing) As List(Of Instance)
        Return Instance.GetLoadBuilder(Of Instance).Load(sqlConn, sqlTrans)
    End Function

    ''' <summary>
    ''' The generic constraint lets a derived type reuse this column map while the factory creates
    ''' instances of that type.
    ''' </summary>
    Protected Overloads Shared Function GetLoadBuilder(Of TInstance As {Instance, New})() As SqlLoadBuilderWithContext(Of TInstance)
        Dim builder As SqlLoadBuilderWithContext(Of TInstance) = OnSiteBusinessEntityBaseWithSavePattern.GetLoadBuilder3G(Of TInstance)

        builder.DatabaseTable = INSTANCE_DATABASE_TABLE_NAME
        ' The factory creates each entity with New, and the InstanceID column fills Element1 of
        ' its data key, which the InstanceID getter later reads.
        builder.GetAndSetEntityFactory(Of Guid)(Function() New TInstance, True).AddDataKeyElement(Of Guid)(InstanceIDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

        ' Values pass through the public setters, so loaded strings are trimmed exactly as they
        ' are when set in code.
        builder.AddColumn(Of String)(CodeDescriptor, Sub(r, valueFromDatabase) r.Code = valueFromDatabase)
        builder.AddColumn(Of String)(DescriptionDescriptor, Sub(r, valueFromDatabase) r.Description = valueFromDatabase)
        builder.AddColumn(Of Boolean)(EmailLogFileDescriptor, Sub(r, valueFromDatabase) r.EmailLogFile = valueFromDatabase)
        builder.AddColumn(Of String)(EmailLogFileRequestedByDescriptor, Sub(r, valueFromDatabase) r.EmailLogFileRequestedBy = valueFromDatabase)
        builder.AddColumn(Of DateTime)(EmailLogFileRequestedOnUTCDescriptor, Sub(r, valueFromDatabase) r.EmailLogFileRequestedOnUTC = valueFromDatabase)

        Return builder.GetSelf
    End Function

End Class
