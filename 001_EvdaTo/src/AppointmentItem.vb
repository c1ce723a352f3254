' Holds one booked service appointment and the criteria for searching appointments.
' AppointmentItem takes part in the IServiceHistory contract: its ID is the service-history ID,
' Equals compares IDs while DetailEquals compares full JSON text, and PopulateData swaps the
' linked customer and vehicle for records fetched from ShopManagement. Its display text depends on
' the thread's current culture and on a ShopManagement setting. AppointmentSearchParameters keeps
' its IDs inside inner item objects that it creates itself.
Imports System.Collections.Generic

<Serializable()> _
Public Class AppointmentItem
    Implements IServiceHistory

    ''' <summary>
    ''' Strings start empty and CannedJobs starts as an empty list, so callers can read or add
    ''' without null checks; AppointmentDate and Hours keep their type defaults.
    ''' </summary>
    Public Sub New()

        AppointmentID = String.Empty
        Note = String.Empty
        Category = String.Empty
        CategoryID = String.Empty
        CannedJobs = New List(Of CannedJobItem)
        CalendarName = String.Empty

        ' Date.MinValue marks the drop-off date as unset.
        _DropOffDate = Date.MinValue

    End Sub

    Public Property AppointmentID() As String
    Public Property Note() As String
    Public Property AppointmentDate() As Date
    Public Property Category() As String
    Public Property CategoryID() As String
    Public Property Hours As Decimal

    <ExcludeFromApiResponse>
    Public Property Customer As CustomerItem

    <ExcludeFromApiResponse>
    Public Property Vehicle As VehicleItem

    <ExcludeFromApiResponse>
    Public Property CannedJobs() As List(Of CannedJobItem)


    Public Property CalendarName As String

    Private Property _DropOffDate As Date

    ''' <summary>
    ''' Reading returns AppointmentDate until a real value is stored; assigning Date.MinValue puts
    ''' it back into fallback mode, so MinValue itself can never be read back.
    ''' </summary>
    Public Property DropOffDate As Date
        Get
            If _DropOffDate = Date.MinValue Then
                Return AppointmentDate
            End If
            Return _DropOffDate
        End Get
        Set(value As Date)
            _DropOffDate = value
        End Set
    End Property

    Public Overridable Function AppointmentDateString() As String
        Dim format As String = Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern.Substring(0, 1).ToLower
        ' Only the culture name decides the order: en-US and es-US put the month first and every
        ' other culture puts the day first, so day 5 of month 3 shows as 3/5 in en-US and 5/3
        ' elsewhere, followed by the two-digit year.
        Select Case Threading.Thread.CurrentThread.CurrentCulture.Name
            Case "en-US", "es-US"
                format = "M/d/yy"
            Case Else
                format = "d/M/yy"
        End Select

        ' When the setting converts to True, the culture's short time is appended after one space.
        If CBool(ShopManagement.Instance.Settings.Item("BOT.MessageManager.bIncludeApptTime")) Then

            Return AppointmentDate.ToString(format) & " " & AppointmentDate.ToShortTimeString()
        Else
            Return AppointmentDate.ToString(format)
        End If

    End Function

    Public Function AppointmentEndDate() As Date
        ' Hours is a decimal count of hours turned into minutes, so Hours 1.5 gives an end 90
        ' minutes after AppointmentDate and Hours 0 gives AppointmentDate itself.
        Return DateAdd(DateInterval.Minute, Hours * 60, AppointmentDate)

    End Function
#Region "IServiceHistory"
    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Appointment
        End Get
    End Property

    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return AppointmentID
    End Function

    Public Sub SetServiceHistoryId(ByVal Id As String) Implements IServiceHistory.SetServiceHistoryId
        AppointmentID = Id
    End Sub

    ''' <summary>
    ''' Items are equal only when their runtime types match exactly and their IDs are equal, so two
    ''' new items with empty IDs compare equal; the other item's ID is read through late binding.
    ''' </summary>
    Public Overrides Function Equals(ByVal ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Me.GetType IsNot ServiceHistoryItem.GetType Then
            Return False
        End If

        Return ServiceHistoryItem.GetServiceHistoryId() = Me.GetServiceHistoryId
    End Function

    ''' <summary>
    ''' Any difference that shows up in the serialized text makes the items unequal, even when their
    ''' IDs match.
    ''' </summary>
    Public Function DetailEquals(ByVal ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Me.GetType IsNot ServiceHistoryItem.GetType Then
            Return False
        End If

        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function

    ''' <summary>
    ''' Changes and returns this same instance rather than a copy. Linked customer and vehicle are
    ''' replaced with the records fetched from ShopManagement, or with Nothing when not found.
    ''' </summary>
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Dim Appointment As AppointmentItem = Me

        With Appointment
            ' The current Customer object is the lookup key, and the record found is populated
            ' before it replaces it.
            If Customer IsNot Nothing Then
                .Customer = CType(ShopManagement.Instance.GetCustomer(Customer)?.PopulateData(), CustomerItem)
            End If

            If Vehicle IsNot Nothing Then
                .Vehicle = CType(ShopManagement.Instance.GetVehicle(Vehicle)?.PopulateData(), VehicleItem)
            End If
        End With

        Return Appointment
    End Function

    ''' <summary>
    ''' Returns an empty string when valid; the customer message starts with a space, which the
    ''' final Trim removes when it is the only message.
    ''' </summary>
    Public Function IsValid(ByVal IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim Msg As String = String.Empty
        ' The string is converted to a Date for the comparison, so an unset AppointmentDate
        ' (Date.MinValue) fails.
        If AppointmentDate < "1/1/2000" Then
            Msg = "Appointment date must be specified."
        End If

        ' Partners skip the customer requirement; for everyone else a missing customer or one with
        ' an empty CustomerID fails.
        If Not IsPartner AndAlso (Customer Is Nothing OrElse (Customer IsNot Nothing And Customer.CustomerID = String.Empty)) Then
            Msg &= " A customer must be selected."
        End If

        Return Msg.Trim()
    End Function

    Public Function Clone(ByVal IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of AppointmentItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' The value is the date's default ToString, so its text follows the current culture.
        Return New KeyValuePair(Of String, String)(AppointmentID, AppointmentDate.ToString())
    End Function
#End Region
End Class


Public Class AppointmentSearchParameters
    ''' <summary>
    ''' Creating the inner customer, vehicle and appointment items here lets the ID properties below
    ''' read and write through them without null checks.
    ''' </summary>
    Public Sub New()

        UseAllLocations = False
        Customer = New CustomerItem
        Vehicle = New VehicleItem
        Appointment = New AppointmentItem

    End Sub

    Public Property AppointmentId() As String
        Get
            Return Appointment.AppointmentID
        End Get
        Set(ByVal value As String)
            Appointment.AppointmentID = value
        End Set
    End Property

    Public Property CustomerId() As String
        Get
            Return Customer.CustomerID
        End Get
        Set(ByVal value As String)
            Customer.CustomerID = value
        End Set
    End Property

    Public Property VehicleId() As String
        Get
            Return Vehicle.VehicleID
        End Get
        Set(ByVal value As String)
            Vehicle.VehicleID = value
        End Set
    End Property

    Public Property StartDate() As Date
    Public Property EndDate() As Date
    Public Property UseAllLocations() As Boolean

    Friend Property Customer As CustomerItem
    Friend Property Vehicle As VehicleItem
    Friend Property Appointment As AppointmentItem

    Public Function StartDateString() As String
        ' Any date before 1901, including an unset StartDate, counts as not given and yields an
        ' empty string.
        If StartDate >= "1/1/1901" Then
            Return StartDate.ToShortDateString()
        End If
        Return String.Empty
    End Function

    Public Function EndDateString() As String
        If EndDate >= "1/1/1901" Then
            Return EndDate.ToShortDateString()
        End If
        Return String.Empty
    End Function

End Class
