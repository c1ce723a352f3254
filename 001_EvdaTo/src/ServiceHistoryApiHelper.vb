' Keeps a shop's local service records (employees, categories, appointments, work orders and work
' in progress) in step with a remote REST API, sending only what changed since the last run.
' Background workers pull lists from ShopManagement and pass each one to ProcessServiceHistory.
' That method compares every record with a per-type disk cache, sends insert/update and delete
' requests through MakeApiRequest, then merges the accepted records into the cache and saves it.
' The token from Authenticate is held in _Token, attached to every request and replaced by the
' re-authentication worker; all syncing is skipped while it is empty. A separate worker polls a
' server-side action queue and raises QueueActionReceived with any items it finds.
Imports System.IO
Imports Newtonsoft.Json

Public Class ServiceHistoryApiHelper

    ''' <summary>
    ''' Holds one record type's last-sent state in memory, loaded from and saved to a JSON file
    ''' under the application path; ProcessServiceHistory reads it to decide what changed and adds
    ''' to it what was accepted.
    ''' </summary>
    Private Class ServiceHistoryCache

        Private Const CACHE_FILE_EXTENSION As String = ".dat"
        Private Const CACHE_DIRECTORY As String = "ServiceHistory\"

        ''' <summary>
        ''' Each value names one cache file through GetCacheFile, and InvalidateAll walks all of
        ''' them, so a new value gets its own file and is deleted on invalidation; Load also needs a
        ''' matching Case, or the list keeps its previous value.
        ''' </summary>
        Public Enum CacheType
            WorkInProgress = 1
            WorkOrderHistory = 2
            PastAppointments = 3
            FutureAppointments = 4
            Categories = 5
            Employees = 6
        End Enum

        ''' <summary>
        ''' Load types this as a concrete List of the record class for the cache type, so the
        ''' deserializer rebuilds items as that class rather than as the interface.
        ''' </summary>
        Private Property ServiceHistoryList As IEnumerable(Of IServiceHistory)
        Private _CacheType As CacheType
        ''' <summary>
        ''' Add sets this whenever it is given at least one record, and Save checks it so an
        ''' untouched cache is not rewritten.
        ''' </summary>
        Private _IsSaveNeeded As Boolean = False

        ''' <summary>
        ''' Leaves the list unset; Load must run before GetItemFromCache, which enumerates it.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(CacheType As CacheType)
            Load(CacheType)
        End Sub

        ''' <summary>
        ''' The empty typed list is created first for two reasons: its runtime type tells the
        ''' deserializer which item class to build, and it stays as the content when no file exists
        ''' or the file yields Nothing.
        ''' </summary>
        Public Sub Load(CacheType As CacheType)
            _CacheType = CacheType
            Select Case _CacheType
                Case ServiceHistoryCache.CacheType.WorkOrderHistory, ServiceHistoryCache.CacheType.WorkInProgress
                    ServiceHistoryList = New List(Of WorkOrderItem)
                Case ServiceHistoryCache.CacheType.PastAppointments, ServiceHistoryCache.CacheType.FutureAppointments
                    ServiceHistoryList = New List(Of AppointmentItem)
                Case ServiceHistoryCache.CacheType.Employees
                    ServiceHistoryList = New List(Of EmployeeItem)
                Case ServiceHistoryCache.CacheType.Categories
                    ServiceHistoryList = New List(Of CategoryItem)
            End Select

            Dim CacheFile As String = GetCacheFile()
            If File.Exists(CacheFile) Then
                Using cacheReader As New StreamReader(CacheFile)
                    Dim serializerSettings = ServiceHistoryUtilities.GetJsonSettings()
                    ' Marking every deserialization error as handled lets Json.NET skip a
                    ' malformed entry and keep reading, instead of throwing and losing the whole
                    ' cache.
                    serializerSettings.Error = (Sub(se, ev)
                                                    ev.ErrorContext.Handled = True
                                                End Sub)
                    Dim serializer = JsonSerializer.Create(serializerSettings)
                    Dim LoadedList = serializer.Deserialize(cacheReader, ServiceHistoryList.GetType)
                    If LoadedList IsNot Nothing Then ServiceHistoryList = LoadedList
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Merges incoming records by ServiceHistoryUtilities.IsEqual: a match replaces the cached
        ''' record in place, and anything unmatched is appended. With cache [A, B] and input [B',
        ''' C], the reverse walk appends C first, then replaces B, giving [A, B', C]. Null or empty
        ''' input changes nothing.
        ''' </summary>
        Public Sub Add(ServiceHistoryToCacheList As IEnumerable(Of IServiceHistory))
            If ServiceHistoryToCacheList IsNot Nothing AndAlso ServiceHistoryToCacheList.Count > 0 Then
                If ServiceHistoryList IsNot Nothing AndAlso ServiceHistoryList.Count > 0 Then
                    'Clone for Performance
                    Dim CurrentCacheList As List(Of IServiceHistory) = ServiceHistoryList.ToList
                    'Loop through in reverse order so we get most recent records first
                    For x As Integer = ServiceHistoryToCacheList.Count - 1 To 0 Step -1
                        ' Reset for each incoming record; because of Exit For, each incoming
                        ' record replaces at most one cached entry, the last equal one in the
                        ' list.
                        Dim FoundInCurrentCache As Boolean = False
                        'Loop through in reverse order so we get most recent records first
                        For y As Integer = CurrentCacheList.Count - 1 To 0 Step -1
                            'Check if Current Record is in Cache List
                            If ServiceHistoryUtilities.IsEqual(ServiceHistoryToCacheList(x), CurrentCacheList(y)) Then
                                FoundInCurrentCache = True
                                _IsSaveNeeded = True
                                'Replace the Cache Record
                                CurrentCacheList(y) = ServiceHistoryToCacheList(x)
                                Exit For
                            End If
                        Next
                        If Not FoundInCurrentCache Then
                            _IsSaveNeeded = True
                            CurrentCacheList.Add(ServiceHistoryToCacheList(x))
                        End If
                    Next
                    ServiceHistoryList = CurrentCacheList
                Else
                    _IsSaveNeeded = True
                    ' An empty cache adopts the caller's list reference itself;
                    ' ProcessServiceHistory passes a fresh list per slice, so later slices merge
                    ' into it through the branch above.
                    ServiceHistoryList = ServiceHistoryToCacheList
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes the whole list to this type's file only if Add has received records since the
        ''' instance was created.
        ''' </summary>
        Public Sub Save()
            If _IsSaveNeeded Then
                ServiceHistoryUtilities.Serialize(ServiceHistoryList, GetCacheFile())
            End If
        End Sub
        Private Function GetCacheFile()
            Return GetCacheFile(_CacheType)
        End Function
        ''' <summary>
        ''' Builds AppPath + "ServiceHistory\" + the lowercased enum name + ".dat", so
        ''' CacheType.WorkInProgress maps to "workinprogress.dat". The folder is created on demand,
        ''' so even InvalidateAll can create it.
        ''' </summary>
        Private Shared Function GetCacheFile(CacheType As CacheType)
            Dim CacheDirectory As String = Utilities.AppPath & CACHE_DIRECTORY
            Dim CacheFileName As String = System.Enum.GetName(GetType(CacheType), CacheType).ToLower

            If Directory.Exists(CacheDirectory) = False Then
                Directory.CreateDirectory(CacheDirectory)
            End If
            Return CacheDirectory & CacheFileName & CACHE_FILE_EXTENSION
        End Function

        ''' <summary>
        ''' Returns the first cached record equal to the given one, with empty children set to null
        ''' so it is in the same normalized form ProcessServiceHistory gives current records.
        ''' </summary>
        Public Function GetItemFromCache(ServiceHistory As IServiceHistory) As Object
            Dim returnObject As IServiceHistory = ServiceHistoryList.FirstOrDefault(Function(x) ServiceHistoryUtilities.IsEqual(x, ServiceHistory))
            ServiceHistoryUtilities.SetEmptyChildrenToNull(returnObject)
            Return returnObject
        End Function

        ''' <summary>
        ''' Past appointments and work order history count as settled: once a record of these types
        ''' is cached, ProcessServiceHistory reuses the cached copy without comparing or uploading
        ''' it.
        ''' </summary>
        Public Function IsCacheFinalized() As Boolean
            Select Case _CacheType
                Case ServiceHistoryCache.CacheType.PastAppointments, ServiceHistoryCache.CacheType.WorkOrderHistory
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Deletes the file of every cache type; a failed delete makes the result False but does
        ''' not stop the remaining deletes. In-memory caches are not touched here, so
        ''' InvalidateCache clears the collection first.
        ''' </summary>
        Public Shared Function InvalidateAll() As Boolean
            Dim Results As Boolean = True
            For Each cache As CacheType In [Enum].GetValues(GetType(CacheType))
                Dim CacheFile As String = GetCacheFile(cache)
                If File.Exists(CacheFile) Then
                    Try
                        File.Delete(CacheFile)
                    Catch ex As Exception
                        Results = False
                    End Try
                End If
            Next
            Return Results
        End Function

    End Class

    ''' <summary>
    ''' Lazily creates and keeps one ServiceHistoryCache per type, so each file is read from disk
    ''' once and later calls share the same in-memory list until Clear.
    ''' </summary>
    Private Class ServiceHistoryCacheCollection
        Private Property _ServiceHistoryCacheDictionary As New Dictionary(Of ServiceHistoryCache.CacheType, ServiceHistoryCache)
        Public Function GetCache(CacheType As ServiceHistoryCache.CacheType) As ServiceHistoryCache
            Dim CacheValue As ServiceHistoryCache = Nothing
            If _ServiceHistoryCacheDictionary.TryGetValue(CacheType, CacheValue) = False Then
                CacheValue = New ServiceHistoryCache(CacheType)
                _ServiceHistoryCacheDictionary.Add(CacheType, CacheValue)
            End If
            Return CacheValue
        End Function

        ''' <summary>
        ''' Dropping the instances makes the next GetCache reload from disk, which after
        ''' InvalidateAll means starting from an empty list.
        ''' </summary>
        Public Sub Clear()
            _ServiceHistoryCacheDictionary.Clear()
        End Sub

    End Class

    ''' <summary>
    ''' Raised once for each record ProcessServiceHistory examines, whether or not it changed or was
    ''' uploaded.
    ''' </summary>
    Public Event ServiceHistoryProcessed(ServiceHistory As IServiceHistory)
    Public Event QueueActionReceived(QueueList As List(Of InsertQueueItem))

    Private Const BASE_URL As String = "https://api.shopservice.example/api/v1/"
    Private Const INTERNAL_SHOP_URL As String = "Internal/Shop/"
    Private Const INTERNAL_URL As String = "Internal/"
    Private Const PARTNER_URL As String = "Partner/"
    ''' <summary>
    ''' ProcessServiceHistory works through lists in slices of this size, uploading and caching each
    ''' slice before it reads the next.
    ''' </summary>
    Private Const UPLOAD_CHUNK_AMOUNT As Integer = 1000
    Private Const REAL_TIME_CHECK_INTERVAL As Integer = 60000 '1 Minute in Milleseconds
    Private Const NIGHTLY_CHECK_INTERVAL As Integer = 86400000 '24 Hour in Milleseconds
    Private Const AUTHENTICATE_INTERVAL As Integer = 43200000 '12 Hour in Milleseconds
    Private Const ACTION_QUEUE_INTERVAL As Integer = 30000 '30 Seconds in Milleseconds
    ''' <summary>
    ''' Hour 23 with a minute from Utilities.GetRandom(0, 59), drawn once per instance. The nightly
    ''' worker starts at this time, and the real-time worker skips work order history for the whole
    ''' of hour 23.
    ''' </summary>
    Private NIGHTLY_CHECK_TIME As New TimeSpan(23, Utilities.GetRandom(0, 59), 0) '11PM

    ''' <summary>
    ''' When True and a debugger is attached, the real-time worker syncs on every tick even if the
    ''' server reports no upload needed; StartHistoryMonitoring clears it when no debugger is
    ''' attached.
    ''' </summary>
    Private IsRealTimeThrottleDisabled As Boolean = False

    Private _WebRequestHelper As WebRequestHelper
    ''' <summary>
    ''' Shared by all workers and read on every request by GetDefaultRequestParameters, so a token
    ''' replaced by the re-authentication worker applies from the next request; an empty value means
    ''' not authenticated.
    ''' </summary>
    Private _Token As String = String.Empty
    Private _PrivateKey As String = String.Empty

    Private _Cache As ServiceHistoryCacheCollection
    Private _ReAuthenticateWorker As RecurringBackgroundWorker
    Private _InitialLoadWorker As RecurringBackgroundWorker
    Private _RealTimeWorker As RecurringBackgroundWorker
    Private _NightlyWorker As RecurringBackgroundWorker
    Private _ActionQueueWorker As RecurringBackgroundWorker
    Private _ActionQueueList As List(Of InsertQueueItem)

    Public Sub New()
        Me.New(ShopManagement.Instance.Settings("BOT.General.ProductKey"))
    End Sub

    ''' <summary>
    ''' Adds TLS 1.2 to the process-wide protocol flags without removing those already enabled, then
    ''' authenticates synchronously. A failed authentication leaves _Token empty, so every later
    ''' sync is skipped until the re-authentication worker succeeds.
    ''' </summary>
    Public Sub New(PrivateKey As String)
        System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or System.Net.SecurityProtocolType.Tls12
        _PrivateKey = PrivateKey
        _WebRequestHelper = New WebRequestHelper
        _Token = Authenticate(_PrivateKey)
        _Cache = New ServiceHistoryCacheCollection
    End Sub

    Public Sub StartReauthenticator()
        _ReAuthenticateWorker = New RecurringBackgroundWorker
        AddHandler _ReAuthenticateWorker.DoWork, (Sub()
                                                      _Token = Authenticate(_PrivateKey)
                                                  End Sub)
        ' The first run is given as the time of day twelve hours from now, matching
        ' AUTHENTICATE_INTERVAL (43,200,000 ms = 12 h), so the token is refreshed about twice a
        ' day.
        _ReAuthenticateWorker.StartRecurring(Now.AddHours(12).TimeOfDay, AUTHENTICATE_INTERVAL)
    End Sub

    Public Sub StartHistoryMonitoring()
        ' Keeps the debug override from taking effect in a run with no debugger attached.
        If Debugger.IsAttached = False AndAlso IsRealTimeThrottleDisabled Then IsRealTimeThrottleDisabled = False

        _InitialLoadWorker = New RecurringBackgroundWorker
        AddHandler _InitialLoadWorker.DoWork, (Sub()
                                                   If IsAuthenticated Then
                                                       CloudLog("Begin Initial Load Sync")
                                                       ' This is checked before uploading. When the server
                                                       ' asks for all history to be resent, the local
                                                       ' caches are deleted so records are compared against
                                                       ' empty caches, and the server is told only if every
                                                       ' file was removed.
                                                       Dim DefaultSyncs = ServiceHistoryAPI.GetServiceHistoryAPI
                                                       If DefaultSyncs.ServiceHistoryResendAllHistory Then
                                                           'Invalidate Cache
                                                           If InvalidateCache() Then
                                                               HttpHelper.ExecuteRalroVexApi("shopupdateservicehistoryresendallhistory")
                                                           End If
                                                       End If

                                                       ' Reference data goes first, then appointments from
                                                       ' now to a year ahead, the last two days of past
                                                       ' appointments and the last month of work orders.
                                                       ProcessServiceHistory(ShopManagement.Instance.GetEmployees, ServiceHistoryCache.CacheType.Employees)
                                                       ProcessServiceHistory(ShopManagement.Instance.GetCategoryItems, ServiceHistoryCache.CacheType.Categories)
                                                       ProcessServiceHistory(ShopManagement.Instance.GetAppointments(Now, DateAdd(DateInterval.Year, 1, Now)), ServiceHistoryCache.CacheType.FutureAppointments)
                                                       ProcessServiceHistory(ShopManagement.Instance.GetAppointments(Now.AddDays(-2), Now), ServiceHistoryCache.CacheType.PastAppointments)
                                                       ProcessServiceHistory(ShopManagement.Instance.GetWorkOrders(Now.AddMonths(-1), Now), ServiceHistoryCache.CacheType.WorkOrderHistory)
                                                       CloudLog("End Initial Load Sync")
                                                   End If
                                               End Sub)
        ' The real-time worker is started only from here, so its 60-second cycle begins after the
        ' initial load has finished, not alongside it.
        AddHandler _InitialLoadWorker.WorkComplete, (Sub()
                                                         _RealTimeWorker.StartRecurring(REAL_TIME_CHECK_INTERVAL)
                                                     End Sub)

        _InitialLoadWorker.RunWorker()

        _RealTimeWorker = New RecurringBackgroundWorker
        AddHandler _RealTimeWorker.DoWork, (Sub()
                                                If IsAuthenticated Then
                                                    Dim DefaultSyncs = ServiceHistoryAPI.GetServiceHistoryAPI()
                                                    ' The server's ServiceHistoryUploadNeeded flag
                                                    ' throttles real-time syncing; when it is false, and
                                                    ' the debug override does not apply, the tick does
                                                    ' nothing.
                                                    If DefaultSyncs.ServiceHistoryUploadNeeded OrElse (IsRealTimeThrottleDisabled AndAlso Debugger.IsAttached) Then
                                                        CloudLog("Begin Real Time Sync")
                                                        If DefaultSyncs.ServiceHistoryResendAllHistory Then
                                                            'Invalidate Cache
                                                            If InvalidateCache() Then
                                                                HttpHelper.ExecuteRalroVexApi("shopupdateservicehistoryresendallhistory")
                                                            End If
                                                        End If

                                                        ProcessServiceHistory(ShopManagement.Instance.GetWorkInProgress, ServiceHistoryCache.CacheType.WorkInProgress)
                                                        ' During hour 23 only work in progress is sent, and
                                                        ' today's work orders are left to the nightly pass.
                                                        ' At 14:05 both lists are processed; at 23:30 only
                                                        ' work in progress is.
                                                        If NIGHTLY_CHECK_TIME.Hours <> Now.Hour Then
                                                            'We Only want Past Items except for at 11pm
                                                            'Real Time work order history will not contain work in progress, this is by design
                                                            ProcessServiceHistory(ShopManagement.Instance.GetWorkOrders(Today, Now), ServiceHistoryCache.CacheType.WorkOrderHistory)
                                                        End If
                                                        CloudLog("End Real Time Sync")
                                                    End If
                                                End If
                                            End Sub)

        'Schedule Nightly Checks

        _NightlyWorker = New RecurringBackgroundWorker
        AddHandler _NightlyWorker.DoWork, (Sub()
                                               If IsAuthenticated Then
                                                   CloudLog("Begin Nightly Sync")
                                                   ProcessServiceHistory(ShopManagement.Instance.GetEmployees, ServiceHistoryCache.CacheType.Employees)
                                                   ProcessServiceHistory(ShopManagement.Instance.GetCategoryItems, ServiceHistoryCache.CacheType.Categories)
                                                   ProcessServiceHistory(ShopManagement.Instance.GetAppointments(Now, DateAdd(DateInterval.Year, 1, Now)), ServiceHistoryCache.CacheType.FutureAppointments)

                                                   Dim DefaultSyncs = ServiceHistoryAPI.GetServiceHistoryAPI
                                                   If DefaultSyncs.ServiceHistoryResendAllHistory Then
                                                       'Invalidate Cache
                                                       If InvalidateCache() Then
                                                           HttpHelper.ExecuteRalroVexApi("shopupdateservicehistoryresendallhistory")
                                                       End If
                                                   End If
                                                   ' After the server records the first full upload,
                                                   ' the nightly run covers only two days of past
                                                   ' appointments and one month of work orders. Before
                                                   ' that it sends one year and ten years, and it marks
                                                   ' the initial upload complete only if the work order
                                                   ' pass had no failed insert/update upload.
                                                   If DefaultSyncs.ServiceHistoryInitialUploadCompleted Then
                                                       ProcessServiceHistory(ShopManagement.Instance.GetAppointments(Now.AddDays(-2), Now), ServiceHistoryCache.CacheType.PastAppointments)
                                                       ProcessServiceHistory(ShopManagement.Instance.GetWorkOrders(Now.AddMonths(-1), Now), ServiceHistoryCache.CacheType.WorkOrderHistory)
                                                   Else
                                                       ProcessServiceHistory(ShopManagement.Instance.GetAppointments(Now.AddYears(-1), Now), ServiceHistoryCache.CacheType.PastAppointments)
                                                       Dim InitialUploadSuccess As Boolean = ProcessServiceHistory(ShopManagement.Instance.GetWorkOrders(Now.AddYears(-10), Now), ServiceHistoryCache.CacheType.WorkOrderHistory)

                                                       If InitialUploadSuccess Then
                                                           HttpHelper.ExecuteRalroVexApi("shopupdateservicehistoryinitialuploadcompleted")
                                                       End If
                                                   End If
                                                   CloudLog("End Nightly Sync")
                                               End If
                                           End Sub)
        _NightlyWorker.StartRecurring(NIGHTLY_CHECK_TIME, NIGHTLY_CHECK_INTERVAL)
    End Sub

    ''' <summary>
    ''' Every 30 seconds (ACTION_QUEUE_INTERVAL) the worker fetches pending queue items and hands a
    ''' non-empty list through e.Result to WorkComplete, which raises QueueActionReceived. Empty or
    ''' failed fetches leave Result unset and raise nothing.
    ''' </summary>
    Public Sub StartActionQueueMonitoring()
        CloudLog("Starting Action Queue Monitoring")
        _ActionQueueWorker = New RecurringBackgroundWorker
        AddHandler _ActionQueueWorker.DoWork, Sub(sender, e)
                                                  Dim QueueList As List(Of InsertQueueItem) = GetQueueActions()
                                                  If QueueList IsNot Nothing AndAlso QueueList.Count > 0 Then
                                                      e.Result = QueueList
                                                  End If
                                              End Sub
        AddHandler _ActionQueueWorker.WorkComplete, Sub(sender, e)
                                                        If e.Result IsNot Nothing AndAlso TypeOf e.Result Is List(Of InsertQueueItem) Then
                                                            RaiseEvent QueueActionReceived(e.Result)
                                                        End If
                                                    End Sub
        _ActionQueueWorker.StartRecurring(ACTION_QUEUE_INTERVAL)
    End Sub

    Public ReadOnly Property IsAuthenticated As Boolean
        Get
            Return (_Token <> String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Sends the product key as a query parameter in a GET and returns the token from the JSON
    ''' reply. It returns an empty string when there is no reply, the reply is empty or it cannot be
    ''' parsed; callers treat empty as not authenticated.
    ''' </summary>
    Public Function Authenticate(ProductKey As String) As String
        CloudLog("Authenticating")
        Dim returnToken As String = String.Empty
        Dim requestData As New WebRequestHelper.RequestParameters With
            {
                .Url = BASE_URL & INTERNAL_URL & "Authenticate?ProductKey=" & ProductKey,
                .Method = WebRequestHelper.RequestMethod.HttpGet,
                .AllowRedirect = True
            }
        Dim requestResults As WebRequestHelper.RequestResponse = MakeApiRequest(requestData)
        Try
            If requestResults IsNot Nothing AndAlso requestResults.Response <> String.Empty Then
                Dim authToken As AuthenticationResponse = JsonConvert.DeserializeObject(Of AuthenticationResponse)(requestResults.Response)
                If authToken IsNot Nothing Then
                    returnToken = authToken.Token
                End If
            End If
            CloudLog("Authentication " & If(returnToken = String.Empty, "Failed", "Success"))
        Catch ex As Exception
        End Try
        Return returnToken
    End Function

    ''' <summary>
    ''' Builds the template that MakeApiRequest merges into every request: the AuthToken header only
    ''' while a token is held, redirects allowed, and JSON content type.
    ''' </summary>
    Private Function GetDefaultRequestParameters() As WebRequestHelper.RequestParameters
        GetDefaultRequestParameters = New WebRequestHelper.RequestParameters()
        If _Token <> String.Empty Then
            GetDefaultRequestParameters.Headers = New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("AuthToken", _Token)}
        End If
        GetDefaultRequestParameters.AllowRedirect = True
        GetDefaultRequestParameters.ContentType = WebRequestHelper.RequestContentType.Json
    End Function

    ''' <summary>
    ''' Creates a throwaway T only to read its ServiceHistoryObjectType for the URL path, so T needs
    ''' a public parameterless constructor; the records go in the body as a JSON array.
    ''' </summary>
    Public Function MakeServiceHistoryInsertOrDeleteRequest(Of T As IServiceHistory)(Method As WebRequestHelper.RequestMethod, ServiceHistoryList As List(Of T), QueryStringParameters As List(Of KeyValuePair(Of String, String))) As WebRequestHelper.RequestResponse
        Dim EmptyItem As T = Activator.CreateInstance(GetType(T))

        'Build Request Object
        Dim requestData As New WebRequestHelper.RequestParameters With
                {
                   .Url = BASE_URL & INTERNAL_SHOP_URL & EmptyItem.ServiceHistoryObjectType.ToString(),
                   .Method = Method,
                   .QueryStringParameters = QueryStringParameters,
                   .Data = ServiceHistoryUtilities.Serialize(ServiceHistoryList.ToArray())
                }

        Return MakeApiRequest(requestData)
    End Function

    ''' <summary>
    ''' Uses the same URL scheme as the insert/delete request, but sends PostData serialized as the
    ''' body of a GET and parses the reply as a list of T.
    ''' </summary>
    Public Function MakeServiceHistoryGetRequest(Of T As IServiceHistory)(PostData As String, QueryStringParameters As List(Of KeyValuePair(Of String, String))) As IEnumerable(Of T)
        Dim EmptyItem As T = Activator.CreateInstance(GetType(T))

        'Build Request Object
        Dim requestData As New WebRequestHelper.RequestParameters With
                {
                   .Url = BASE_URL & INTERNAL_SHOP_URL & EmptyItem.ServiceHistoryObjectType.ToString(),
                   .Method = WebRequestHelper.RequestMethod.HttpGet,
                   .QueryStringParameters = QueryStringParameters,
                   .Data = ServiceHistoryUtilities.Serialize(PostData)
                }

        Dim requestResults As WebRequestHelper.RequestResponse = MakeApiRequest(requestData)
        Return JsonConvert.DeserializeObject(Of List(Of T))(requestResults.Response, ServiceHistoryUtilities.GetJsonSettings())
    End Function

    ''' <summary>
    ''' Any query parameter named ShopClientKey sends the request to the partner path instead of the
    ''' internal shop path; the parameter list must not be Nothing because it is enumerated.
    ''' </summary>
    Public Function MakeServiceHistoryGetRequest(ObjectType As ShopManagement.ServiceHistoryObjectType, QueryStringParameters As List(Of KeyValuePair(Of String, String))) As WebRequestHelper.RequestResponse
        Dim IsPartnerCall As Boolean = False
        For Each q In QueryStringParameters
            If q.Key = "ShopClientKey" Then IsPartnerCall = True : Exit For
        Next

        Dim requestData As New WebRequestHelper.RequestParameters With
            {
               .Url = BASE_URL & If(IsPartnerCall, PARTNER_URL, INTERNAL_SHOP_URL) & ObjectType.ToString(),
                .Method = WebRequestHelper.RequestMethod.HttpGet,
                .QueryStringParameters = QueryStringParameters
            }
        Return MakeApiRequest(requestData)
    End Function

    ''' <summary>
    ''' Adds each default header whose key the caller has not already set, so a caller-supplied
    ''' AuthToken wins, and always forces JSON content type. The passed parameters object is
    ''' modified in place.
    ''' </summary>
    Public Function MakeApiRequest(RequestParameters As WebRequestHelper.RequestParameters) As WebRequestHelper.RequestResponse
        Dim defaultHeaders = GetDefaultRequestParameters()
        If RequestParameters.Headers Is Nothing Then RequestParameters.Headers = New List(Of KeyValuePair(Of String, String))
        For Each Header In defaultHeaders.Headers
            'Only Add If Not Passed In From the Calling Code
            Dim HasHeader As Boolean = False
            For Each x In RequestParameters.Headers
                If Header.Key = x.Key Then
                    HasHeader = True
                    Exit For
                End If
            Next
            If HasHeader = False Then
                RequestParameters.Headers.Add(Header)
            End If
        Next

        RequestParameters.ContentType = defaultHeaders.ContentType

        Return _WebRequestHelper.MakeWebRequest(RequestParameters)
    End Function

    ''' <summary>
    ''' Starts from an empty list so a reply that fails to parse comes back empty rather than
    ''' throwing; a reply that parses to null still yields Nothing, which the queue worker checks
    ''' for.
    ''' </summary>
    Public Function GetQueueActions() As List(Of InsertQueueItem)
        Dim returnList As New List(Of InsertQueueItem)

        Dim requestData As New WebRequestHelper.RequestParameters With
            {
                .Url = BASE_URL & INTERNAL_SHOP_URL & "InsertQueue",
                .Method = WebRequestHelper.RequestMethod.HttpGet
            }

        Dim requestResults As WebRequestHelper.RequestResponse = MakeApiRequest(requestData)
        Try
            returnList = JsonConvert.DeserializeObject(Of List(Of InsertQueueItem))(requestResults.Response, ServiceHistoryUtilities.GetJsonSettings())
        Catch ex As Exception
        End Try

        Return returnList
    End Function

    Public Sub DeleteQueueAction(Queue As InsertQueueItem)
        DeleteQueueAction(New List(Of InsertQueueItem) From {Queue})
    End Sub

    ''' <summary>
    ''' Removes queue items by POSTing them as a JSON array to the same InsertQueue path that
    ''' GetQueueActions reads; the response is not inspected.
    ''' </summary>
    Public Sub DeleteQueueAction(QueueList As List(Of InsertQueueItem))
        'Build Request Object
        Dim requestData As New WebRequestHelper.RequestParameters With
            {
               .Url = BASE_URL & INTERNAL_SHOP_URL & "InsertQueue",
               .Method = WebRequestHelper.RequestMethod.HttpPost,
               .Data = ServiceHistoryUtilities.Serialize(QueueList.ToArray())
            }
        MakeApiRequest(requestData)
    End Sub

    ''' <summary>
    ''' Runs the full initial upload synchronously, with the same ranges as the nightly first-upload
    ''' branch, then reports the initial upload complete without checking the results.
    ''' </summary>
    Public Sub UploadHistory()
        ProcessServiceHistory(ShopManagement.Instance.GetEmployees, ServiceHistoryCache.CacheType.Employees)
        ProcessServiceHistory(ShopManagement.Instance.GetCategoryItems, ServiceHistoryCache.CacheType.Categories)
        ProcessServiceHistory(ShopManagement.Instance.GetAppointments(Now, DateAdd(DateInterval.Year, 1, Now)), ServiceHistoryCache.CacheType.FutureAppointments)
        ProcessServiceHistory(ShopManagement.Instance.GetAppointments(Now.AddYears(-1), Now), ServiceHistoryCache.CacheType.PastAppointments)
        ProcessServiceHistory(ShopManagement.Instance.GetWorkOrders(Now.AddYears(-10), Now), ServiceHistoryCache.CacheType.WorkOrderHistory)
        HttpHelper.ExecuteRalroVexApi("shopupdateservicehistoryinitialuploadcompleted")
    End Sub

    ''' <summary>
    ''' Returns False if not authenticated or if any slice's insert/update upload reports an error,
    ''' and True otherwise. Delete requests do not affect the result because their responses are not
    ''' read.
    ''' </summary>
    Private Function ProcessServiceHistory(Of T As IServiceHistory)(ServiceHistoryListFromDatabase As List(Of T), CacheType As ServiceHistoryCache.CacheType) As Boolean
        Dim IsSuccess As Boolean = False
        CloudLog("Begin Processing: " & CacheType.ToString)
        If IsAuthenticated Then
            IsSuccess = True
            Dim CacheLocal As ServiceHistoryCache = _Cache.GetCache(CacheType)
            'Build List of Changed Objects
            CloudLog("Records To Process: " & ServiceHistoryListFromDatabase.Count)
            Dim WriteCache As New List(Of T)
            If ServiceHistoryListFromDatabase.Count > 0 Then
                Dim RecordCounter As Integer = 0
                Do While RecordCounter < ServiceHistoryListFromDatabase.Count
                    ' Math.Min keeps the last slice in bounds: with 2,500 records the slices are
                    ' 0–999, 1000–1999 and then 500 records from 2000.
                    Dim ServiceHistoryChunkList As List(Of T) = ServiceHistoryListFromDatabase.GetRange(RecordCounter, Math.Min(UPLOAD_CHUNK_AMOUNT, ServiceHistoryListFromDatabase.Count - RecordCounter))

                    Dim ServiceHistoryCacheChangedList As New List(Of T)
                    Dim ServiceHistoryRealTimeUploadList As New List(Of T)
                    Dim ServiceHistoryRealTimeDeleteList As New List(Of IServiceHistory)

                    Dim ProcessedRecordCounter As Integer = 0

                    For Each historyItem As T In ServiceHistoryChunkList
                        'Determine If Record is Cached
                        'Cache
                        Dim UpdatedHistoryItem As T = Nothing
                        Dim RealTimeUpdateHistoryItem As T = Nothing
                        ' A cached record of a settled type (past appointments, work order
                        ' history) is kept as it is and never compared or uploaded again.
                        Dim CachedItem = CType(CacheLocal.GetItemFromCache(historyItem), T)
                        If CachedItem IsNot Nothing AndAlso CacheLocal.IsCacheFinalized Then
                            UpdatedHistoryItem = CachedItem
                        Else
                            'Clone and clean current value
                            Dim CleanCurrentHistoryItem As T = historyItem.Clone(True)
                            ServiceHistoryUtilities.SetEmptyChildrenToNull(CleanCurrentHistoryItem)
                            'Compare value with Cache
                            If ServiceHistoryUtilities.IsChanged(CachedItem, CleanCurrentHistoryItem) Then
                                'Process changes
                                'Build Realtime Submission 
                                UpdatedHistoryItem = CleanCurrentHistoryItem.Clone(False)
                                ' Fills the delete list from the cached and current versions, and
                                ' takes Item1 of the insert/update result as the record to upload;
                                ' both lists are sent only after the whole slice has been
                                ' examined.
                                ServiceHistoryUtilities.FindServiceHistoryForDelete(ServiceHistoryRealTimeDeleteList, CachedItem, CleanCurrentHistoryItem)
                                RealTimeUpdateHistoryItem = ServiceHistoryUtilities.FindServiceHistoryForInsertUpdate(CleanCurrentHistoryItem, CachedItem).Item1

                                If RealTimeUpdateHistoryItem IsNot Nothing Then
                                    Dim UpdatedHistoryItemObject As IServiceHistory = RealTimeUpdateHistoryItem
                                    ServiceHistoryUtilities.SetEmptyChildrenToNull(UpdatedHistoryItemObject)
                                    RealTimeUpdateHistoryItem = UpdatedHistoryItemObject
                                    ServiceHistoryRealTimeUploadList.Add(RealTimeUpdateHistoryItem)
                                End If
                            Else
                                ' Unchanged records are still written back to the cache: settled
                                ' types store the original record, and the others store the
                                ' cleaned copy.
                                If CacheLocal.IsCacheFinalized Then
                                    UpdatedHistoryItem = historyItem
                                Else
                                    UpdatedHistoryItem = CleanCurrentHistoryItem
                                End If
                            End If
                        End If

                        If Not UpdatedHistoryItem Is Nothing Then
                            'Save Changes to Cache Object
                            Dim UpdatedHistoryItemObject As IServiceHistory = UpdatedHistoryItem
                            ServiceHistoryUtilities.SetEmptyChildrenToNull(UpdatedHistoryItemObject)
                            UpdatedHistoryItem = UpdatedHistoryItemObject
                            ServiceHistoryCacheChangedList.Add(UpdatedHistoryItem)
                        End If

                        'Raise Event
                        RaiseEvent ServiceHistoryProcessed(historyItem)

                        'Debug Info
                        ProcessedRecordCounter += 1
                        Console.WriteLine("Processed Record: " & ProcessedRecordCounter & "/" & ServiceHistoryChunkList.Count)
                    Next

                    If ServiceHistoryRealTimeDeleteList.Count > 0 Then
                        DebugHelper.WriteLog("Real Time Records Deletes:" & ServiceHistoryRealTimeDeleteList.Count)
                        ' Groups deletes by concrete class by scanning every loaded assembly for
                        ' non-interface types that implement IServiceHistory, so each class is
                        ' sent in its own request.
                        For Each ItemType In AppDomain.CurrentDomain.GetAssemblies().SelectMany(Function(s) s.GetTypes()).Where(Function(typ) GetType(IServiceHistory).IsAssignableFrom(typ) And Not typ.IsInterface)
                            ' TypedDeleteList is typed Object, so Add and Count below are bound at run time
                            ' against a List of that concrete type.
                            Dim TypedDeleteList = Activator.CreateInstance(GetType(List(Of )).MakeGenericType(New Type() {ItemType}))
                            For Each DeleteObject In ServiceHistoryRealTimeDeleteList
                                If DeleteObject.GetType() = ItemType Then
                                    TypedDeleteList.add(DeleteObject)
                                End If
                            Next
                            If TypedDeleteList.Count > 0 Then
                                ' The call is late-bound, so the generic method receives the
                                ' concrete list type and builds the URL from that class's
                                ' ServiceHistoryObjectType.
                                MakeServiceHistoryInsertOrDeleteRequest(WebRequestHelper.RequestMethod.HttpDelete, TypedDeleteList, Nothing)
                            End If
                        Next
                    End If

                    If ServiceHistoryRealTimeUploadList.Count > 0 Then
                        CloudLog("Real Time Records Insert Updates: " & ServiceHistoryRealTimeUploadList.Count)
                        Dim UploadResults As WebRequestHelper.RequestResponse = MakeServiceHistoryInsertOrDeleteRequest(Of T)(WebRequestHelper.RequestMethod.HttpPost, ServiceHistoryRealTimeUploadList, Nothing)
                        ' On a failed upload, the records that were sent are removed from this
                        ' slice's cache list. The cache then keeps its older copy, and the next
                        ' run compares against that. Records that were unchanged or only produced
                        ' deletes are still cached.
                        If UploadResults.ErrorMessage <> String.Empty Then
                            IsSuccess = False
                            CloudLog("Upload Failed", UploadResults.ErrorMessage)
                            For Each uploadedItem In ServiceHistoryRealTimeUploadList
                                For Each cacheItem In ServiceHistoryCacheChangedList
                                    If ServiceHistoryUtilities.IsEqual(uploadedItem, cacheItem) Then
                                        ' Exit For follows the removal at once, so the enumerator
                                        ' is never advanced after the list has changed.
                                        ServiceHistoryCacheChangedList.Remove(cacheItem)
                                        Exit For
                                    End If
                                Next
                            Next
                        End If
                    End If

                    If ServiceHistoryCacheChangedList.Count > 0 Then
                        'Save Changes to Cache
                        CacheLocal.Add(ServiceHistoryCacheChangedList)
                    End If
                    ' RecordCounter steps by 1,000, so the cache is saved after every second slice
                    ' (at 2,000, 4,000, …) and once more at the end; with 2,500 records it saves
                    ' at 2,000 and again after the loop.
                    RecordCounter += UPLOAD_CHUNK_AMOUNT
                    'Save the cache every 2000 records, in case the next break, the next process just is processing the cache most of the time.
                    If RecordCounter Mod 2000 = 0 Then
                        CacheLocal.Save()
                    End If
                Loop
            End If
            ' This final save covers the last slice and also runs for an empty source list, but it
            ' only writes if Add received records.
            CacheLocal.Save()
        End If
        CloudLog("End Processing: " & CacheType.ToString)
        GC.Collect()
        Return IsSuccess
    End Function

    ''' <summary>
    ''' Clears the in-memory caches before deleting the files, so no earlier instance keeps serving
    ''' or saving old records. It returns False if any file could not be deleted, and callers then
    ''' skip telling the server that the resend was handled.
    ''' </summary>
    Public Function InvalidateCache() As Boolean
        _Cache.Clear()
        Return ServiceHistoryCache.InvalidateAll()
    End Function

    ''' <summary>
    ''' Every entry goes to the cloud log under the "ServiceHistory" category, with an empty string
    ''' as the last argument.
    ''' </summary>
    Public Shared Sub CloudLog(EventName As String)
        CloudLog(EventName, String.Empty)
    End Sub

    Public Shared Sub CloudLog(EventName As String, Message As String)
        DebugHelper.WriteCloudLog("ServiceHistory", EventName, Message, String.Empty)
    End Sub
End Class
