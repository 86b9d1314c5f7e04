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

    Friend Shared Function LoadOfType(Of T As {Contact, New})(contactType As Integer, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of T)
        Return OnSiteBusinessEntityBase.Query("SELECT [ContactID], [Name], [Address] FROM [dbo].[Contact] WHERE [ContactType] = @p0 ORDER BY [Name]",
                                              Function(r) New T With {.ContactID = r.GetGuid(0), .Name = r.GetString(1), .Address = TryCast(r(2), String)}, sqlConn, sqlTrans, New Object() {contactType})
    End Function
End Class

Public Class Client
    Inherits Contact

    Public Shared Function Load(clientLoadOptions As Object, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of Client)
        Return LoadOfType(Of Client)(0, sqlConn, sqlTrans)
    End Function
End Class

Public Class Person
    Inherits Contact

    Public Shared Function Load(Of T As {Person, New})(personLoadOptions As Object, sqlConn As SqlConnection, sqlTrans As SqlTransaction) As List(Of T)
        Return LoadOfType(Of T)(1, sqlConn, sqlTrans)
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
    Private ReadOnly m_OwnerID As Guid
    Private ReadOnly m_Filter As ActivitySearchFilterState.ActivityFilter
    Private ReadOnly m_Describe As Action(Of CombinedDisplayActivity)
    Private m_Activities As List(Of CombinedDisplayActivity)

    Public Sub New(job As Job, loadOptions As ActivitySearchFilterState.ActivitySearchFilterLoadOptions)
        Me.New(job.WorkflowID, DirectCast(loadOptions.JobLoadOptions, ActivitySearchFilterState.ActivityFilter),
               Sub(a)
                   a.ContractNo = job.ContractNo
                   a.EntityName = job.Name
                   a.SingleLineAddress = job.Address
               End Sub)
    End Sub

    Public Sub New(contact As Contact, loadOptions As ActivitySearchFilterState.ActivitySearchFilterLoadOptions)
        Me.New(contact.ContactID, DirectCast(If(TypeOf contact Is Person, loadOptions.PersonLoadOptions, loadOptions.ClientLoadOptions), ActivitySearchFilterState.ActivityFilter),
               Sub(a)
                   a.EntityName = contact.Name
                   a.SingleLineAddress = contact.Address
               End Sub)
    End Sub

    Private Sub New(ownerID As Guid, filter As ActivitySearchFilterState.ActivityFilter, describe As Action(Of CombinedDisplayActivity))
        m_OwnerID = ownerID
        m_Filter = filter
        m_Describe = describe
    End Sub

    ''' <summary>The owner's activities that pass the search, read on first use.</summary>
    Public ReadOnly Property GetDynamicActivities As IEnumerable(Of CombinedDisplayActivity)
        Get
            If m_Activities Is Nothing Then
                m_Activities = OnSiteBusinessEntityBase.Query(
                    "SELECT [ActivityType], [Description], [BookedStart], [ForecastedStart], [Start], [ForecastedCompletion], [BookedCompletion], [Completion], [ServiceProvider], [AheadBehind], [UserName], [DefectDetail], [DefectAction], [DefectLocation], [DefectCategory] FROM [dbo].[Activity] WHERE [OwnerID] = @p0 ORDER BY [BookedStart]",
                    Function(r)
                        Dim value = Function(i As Integer) If(r.IsDBNull(i), Nothing, r.GetValue(i))
                        Dim activity As New CombinedDisplayActivity With {.ActivityType = r.GetString(0), .Description = value(1), .BookedStart = value(2), .ForecastedStart = value(3), .Start = value(4),
                            .ForecastedCompletion = value(5), .BookedCompletion = value(6), .Completion = value(7), .ServiceProvider = value(8), .AheadBehind = value(9), .User = value(10),
                            .DefectDetail = value(11), .DefectAction = value(12), .DefectLocation = value(13), .DefectCategory = value(14)}
                        m_Describe(activity)
                        Return activity
                    End Function, values:=New Object() {m_OwnerID}).Where(AddressOf m_Filter.Matches).ToList()
            End If
            Return m_Activities
        End Get
    End Property

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, CombinedDisplayActivityGroup)
        Return other IsNot Nothing AndAlso other.m_OwnerID = m_OwnerID
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return m_OwnerID.GetHashCode()
    End Function
End Class

''' <summary>
''' The values of an activity search, restored from a stored search filter. FilterValues holds
''' "Key=Value" pairs separated by ";": Include (any of Jobs, Clients, People; all when absent),
''' ActivityType and User.
''' </summary>
Public Class ActivitySearchFilterState
    ''' <summary>Keeps the activities of the type and user searched for.</summary>
    Public Class ActivityFilter
        Public Property ActivityType As String
        Public Property User As String

        Public Function Matches(activity As CombinedDisplayActivity) As Boolean
            Return (String.IsNullOrEmpty(ActivityType) OrElse String.Equals(ActivityType, activity.ActivityType, StringComparison.OrdinalIgnoreCase)) AndAlso
                   (String.IsNullOrEmpty(User) OrElse String.Equals(User, activity.User, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class ActivitySearchFilterLoadOptions
        Public Property JobLoadOptions As Object
        Public Property ClientLoadOptions As Object
        Public Property PersonLoadOptions As Object
    End Class

    Private m_Values As Dictionary(Of String, String)
    Private m_IsInitialized As Boolean

    Public Sub Initialize(sqlConn As SqlConnection, sqlTrans As SqlTransaction)
        m_IsInitialized = sqlConn.State = ConnectionState.Open
    End Sub

    Public Sub RestoreValues(storedSearchFilter As StoredSearchFilter)
        If Not m_IsInitialized Then Throw New InvalidOperationException("The activity search is not initialised.")
        m_Values = If(storedSearchFilter.FilterValues, "").Split(";"c).Select(Function(p) p.Split({"="c}, 2)).Where(Function(p) p.Length = 2).
                   ToDictionary(Function(p) p(0).Trim(), Function(p) p(1).Trim(), StringComparer.OrdinalIgnoreCase)
    End Sub

    Public ReadOnly Property GetActivitySearchFilterLoadOptions As ActivitySearchFilterLoadOptions
        Get
            Dim value = Function(key As String) If(m_Values.ContainsKey(key), m_Values(key), Nothing)
            Dim include = If(value("Include"), "Jobs,Clients,People").Split(","c).Select(Function(i) i.Trim()).ToList()
            Dim filter As New ActivityFilter With {.ActivityType = value("ActivityType"), .User = value("User")}
            Dim pick = Function(name As String) If(include.Contains(name, StringComparer.OrdinalIgnoreCase), filter, Nothing)
            Return New ActivitySearchFilterLoadOptions With {.JobLoadOptions = pick("Jobs"), .ClientLoadOptions = pick("Clients"), .PersonLoadOptions = pick("People")}
        End Get
    End Property
End Class
