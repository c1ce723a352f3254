''' <summary>
''' Appointment entry in service history, identified by AppointmentID. The constructor leaves every
''' string empty and CannedJobs an empty list, never Nothing.
''' </summary>
<Serializable>
Public Class AppointmentItem
    Implements IServiceHistory

    Public Sub New()
        AppointmentID = String.Empty
        Note = String.Empty
        Category = String.Empty
        CategoryID = String.Empty
        CannedJobs = New List(Of CannedJobItem)
        CalendarName = String.Empty
    End Sub
    Public Property AppointmentID As String
    Public Property Note As String
    Public Property AppointmentDate As Date
    Public Property Category As String
    Public Property CategoryID As String
    Public Property Hours As Decimal
    <ExcludeFromApiResponse>
    Public Property Customer() As CustomerItem
    <ExcludeFromApiResponse>
    Public Property Vehicle() As VehicleItem
    <ExcludeFromApiResponse>
    Public Property CannedJobs As List(Of CannedJobItem)
    Public Property CalendarName As String

    Public Overridable Function AppointmentDateString() As String
        Dim AppointmentDateFormat As String = Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern.Substring(0, 1).ToLower
        ' Only en-US and es-US get month-first order; every other culture gets day-first. Both use
        ' a two-digit year.
        Select Case Threading.Thread.CurrentThread.CurrentCulture.Name
            Case "en-US", "es-US"
                AppointmentDateFormat = "M/d/yy"
            Case Else
                AppointmentDateFormat = "d/M/yy"
        End Select
        ' The setting value goes through CBool. The appended time uses the current culture's short
        ' time pattern.
        If CBool(ShopManagement.Instance.Settings("BOT.MessageManager.bIncludeApptTime")) Then
            Return Me.AppointmentDate.ToString(AppointmentDateFormat) & " " & Me.AppointmentDate.ToShortTimeString
        Else
            Return Me.AppointmentDate.ToString(AppointmentDateFormat)
        End If
    End Function

    Private Property _DropOffDate As Date = Nothing
    Public Property DropOffDate As Date
        Get
            ' An unset drop-off date equals Date.MinValue, so it falls back to AppointmentDate.
            ' Assigning Nothing restores that fallback.
            If _DropOffDate = Nothing Then
                Return Me.AppointmentDate
            Else
                Return _DropOffDate
            End If
        End Get
        Set(value As Date)
            _DropOffDate = value
        End Set
    End Property

    Public Function AppointmentEndDate() As Date
        ' Hours is converted to minutes, so 1.5 hours adds 90 minutes. Zero hours returns the
        ' start time.
        Return DateAdd(DateInterval.Minute, Convert.ToDouble(Me.Hours * 60), Me.AppointmentDate)
    End Function
    Public ReadOnly Property ServiceHistoryObjectType() As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Appointment
        End Get
    End Property
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return AppointmentID
    End Function
    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        AppointmentID = Id
    End Sub
    ''' <summary>
    ''' Two items are equal when they have the same type and ID, whatever their other fields hold.
    ''' DetailEquals compares the full JSON instead.
    ''' </summary>
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not Me.[GetType]() Is ServiceHistoryItem.[GetType]() Then
            Return False
        End If
        Return ServiceHistoryItem.GetServiceHistoryId = Me.GetServiceHistoryId
    End Function
    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.[GetType]() Is ServiceHistoryItem.[GetType]() Then
            Return False
        End If
        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function
    ''' <summary>
    ''' Replaces Customer and Vehicle on this same instance and returns it.
    ''' </summary>
    Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Dim AppointmentItem = Me
        If AppointmentItem.Customer IsNot Nothing Then
            AppointmentItem.Customer = AppointmentItem.Customer.PopulateData
        End If
        If AppointmentItem.Vehicle IsNot Nothing Then
            AppointmentItem.Vehicle = AppointmentItem.Vehicle.PopulateData
        End If
        Return AppointmentItem
    End Function
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim ValidationMessage As String = String.Empty
        ' An unset date (Date.MinValue) fails this check, as does any date before 2000.
        If Me.AppointmentDate < "1/1/2000" Then ValidationMessage = "Appointment date must be specified."
        ' Partners skip the customer check. A customer with an empty ID counts as missing.
        If Not IsPartner Then
            If Me.Customer Is Nothing _
                OrElse (Me.Customer IsNot Nothing And Me.Customer.CustomerID = String.Empty) Then
                ValidationMessage &= " A customer must be selected."
            End If
        End If
        ' Trim drops the leading space when only the customer message is present. An empty result
        ' means the item is valid.
        Return ValidationMessage.Trim
    End Function
    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of AppointmentItem)(Me, IsPopulated)
    End Function
    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        Return New KeyValuePair(Of String, String)(Me.AppointmentID, Me.AppointmentDate.ToString)
    End Function

End Class
