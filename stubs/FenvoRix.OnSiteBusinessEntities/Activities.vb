' Stand-in for FenvoRix.OnSiteBusinessEntities (the OnSite Companion entities, not to be had
' here): stored searches, contacts and the activities that an activity search finds. Called
' members only, written from the OnSite Service activity report's calls.
Imports System.Data.SqlClient

Public Class StoredSearchFilterLoadOptions
End Class

''' <summary>A search that a user stored; activity searches are told apart by Identifier.</summary>
Public Class StoredSearchFilter
    Public Enum FilterOwnerTypeEnum
        User
    End Enum

    Public Const ActivitySearchCompanyIdentifier As String = "ActivitySearchCompany"
    Public Const ActivitySearchUserIdentifier As String = "ActivitySearchUser"

    Public Property StoredSearchFilterID As Guid
    Public Property Name As String
    Public Property Identifier As String
    Public Property FilterValues As String

    Public Property OwnerUserID As Guid

    ''' <summary>The stored searches that the users given own.</summary>
    Public Shared Function Load(users As List(Of User), ownerType As FilterOwnerTypeEnum, loadOptions As StoredSearchFilterLoadOptions, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of StoredSearchFilter)
        Dim owners = New HashSet(Of Guid)(users.Select(Function(u) u.UserID))
        Return OnSiteBusinessEntityBase.Query("SELECT [StoredSearchFilterID], [OwnerUserID], [Name], [Identifier], [FilterValues] FROM [dbo].[StoredSearchFilter]",
                                              Function(r) New StoredSearchFilter With {.StoredSearchFilterID = r.GetGuid(0), .OwnerUserID = r.GetGuid(1), .Name = r.GetString(2), .Identifier = r.GetString(3), .FilterValues = TryCast(r(4), String)},
                                              sqlConn, sqlTrans).Where(Function(f) owners.Contains(f.OwnerUserID)).ToList()
    End Function
End Class

Public Class Contact
    Public Property ContactID As Guid
    Public Property Name As String
    Public Property Address As String
End Class

Public Class Client
    Inherits Contact

    Public Shared Function Load(clientLoadOptions As Object, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of Client)
        Throw New NotImplementedException("Clients: see the issue 'Report emailer'.")
    End Function
End Class

Public Class Person
    Inherits Contact

    Public Shared Function Load(Of T As Person)(personLoadOptions As Object, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of T)
        Throw New NotImplementedException("People: see the issue 'Report emailer'.")
    End Function
End Class

''' <summary>One activity row of an activity search, from a job or a contact.</summary>
Public Class CombinedDisplayActivity
    Public Shared ReadOnly JobActivity_ContractNo As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.ContractNo)
    Public Shared ReadOnly EntityNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.EntityName)
    Public Shared ReadOnly SingleLineAddressDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.SingleLineAddress)
    Public Shared ReadOnly Activity_Description As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.Description)
    Public Shared ReadOnly Activity_BookedStart As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, Date?)(Function(a) a.BookedStart)
    Public Shared ReadOnly Activity_ForecastedStart As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, Date?)(Function(a) a.ForecastedStart)
    Public Shared ReadOnly Activity_Start As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, Date?)(Function(a) a.Start)
    Public Shared ReadOnly Activity_ForecastedCompletion As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, Date?)(Function(a) a.ForecastedCompletion)
    Public Shared ReadOnly Activity_BookedCompletion As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, Date?)(Function(a) a.BookedCompletion)
    Public Shared ReadOnly Activity_Completion As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, Date?)(Function(a) a.Completion)
    Public Shared ReadOnly Activity_ServiceProvider As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.ServiceProvider)
    Public Shared ReadOnly Activity_AheadBehind As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, Integer?)(Function(a) a.AheadBehind)
    Public Shared ReadOnly Activity_User As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.User)
    Public Shared ReadOnly Activity_Type As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.ActivityType)
    Public Shared ReadOnly DefectActivity_Detail As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.DefectDetail)
    Public Shared ReadOnly DefectActivity_Action As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.DefectAction)
    Public Shared ReadOnly DefectActivity_Location As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.DefectLocation)
    Public Shared ReadOnly DefectActivity_Category As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CombinedDisplayActivity, String)(Function(a) a.DefectCategory)

    Public Property ContractNo As String
    Public Property EntityName As String
    Public Property SingleLineAddress As String
    Public Property Description As String
    Public Property BookedStart As Date?
    Public Property ForecastedStart As Date?
    Public Property Start As Date?
    Public Property ForecastedCompletion As Date?
    Public Property BookedCompletion As Date?
    Public Property Completion As Date?
    Public Property ServiceProvider As String
    Public Property AheadBehind As Integer?
    Public Property User As String
    Public Property ActivityType As String
    Public Property DefectDetail As String
    Public Property DefectAction As String
    Public Property DefectLocation As String
    Public Property DefectCategory As String
End Class

''' <summary>The activities of one job or contact that an activity search keeps.</summary>
Public Class CombinedDisplayActivityGroup
    Public Sub New(job As Job, loadOptions As ActivitySearchFilterState.ActivitySearchFilterLoadOptions)
        Throw New NotImplementedException("Activities: see the issue 'Report emailer'.")
    End Sub

    Public Sub New(contact As Contact, loadOptions As ActivitySearchFilterState.ActivitySearchFilterLoadOptions)
        Throw New NotImplementedException("Activities: see the issue 'Report emailer'.")
    End Sub

    Public ReadOnly Property GetDynamicActivities As IEnumerable(Of CombinedDisplayActivity)
        Get
            Throw New NotImplementedException("Activities: see the issue 'Report emailer'.")
        End Get
    End Property
End Class

''' <summary>The values of an activity search, restored from a stored search filter.</summary>
Public Class ActivitySearchFilterState
    Public Class ActivitySearchFilterLoadOptions
        Public Property JobLoadOptions As Object
        Public Property ClientLoadOptions As Object
        Public Property PersonLoadOptions As Object
    End Class

    Public Sub Initialize(sqlConn As SqlConnection, sqlTrans As SqlTransaction)
        Throw New NotImplementedException("Activity searches: see the issue 'Report emailer'.")
    End Sub

    Public Sub RestoreValues(storedSearchFilter As StoredSearchFilter)
        Throw New NotImplementedException("Activity searches: see the issue 'Report emailer'.")
    End Sub

    Public ReadOnly Property GetActivitySearchFilterLoadOptions As ActivitySearchFilterLoadOptions
        Get
            Throw New NotImplementedException("Activity searches: see the issue 'Report emailer'.")
        End Get
    End Property
End Class
