' Holds a work order's header data, totals, people and line items, and lets it act as a
' service-history item. The constructors give every scalar an empty or zero default and create
' empty employee and line-item holders, but leave Customer and Vehicle as Nothing until they are
' loaded. PopulateData comes in a shared form and an instance form. Both fetch the stored order
' through ShopManagement.Instance, then fill its line items, customer and vehicle, and clear links
' that point back up the graph. Equality uses WorkOrderID alone, while GetUniqueID also adds the
' location. WorkOrderSearchParameters carries search criteria and stores its IDs inside its own
' item objects.
Imports Newtonsoft.Json

<Serializable()>
Public Class WorkOrderItem
    Implements IServiceHistory
    ''' <summary>
    ''' No constructor sets WorkOrderType, so a new item is an Estimate, the enum's first,
    ''' zero-valued member.
    ''' </summary>
    Public Enum OrderType
        Estimate
        RepairOrder
        Invoice
    End Enum

    Public Property WorkOrderID As String
    Public Property WorkOrderNumber As String
    Public Property WorkOrderType As OrderType
    <ExcludeFromApiResponseAttribute>
    Public Property Customer As CustomerItem
    <ExcludeFromApiResponseAttribute>
    Public Property Vehicle As VehicleItem
    Public Property OdometerIn As Integer
    Public Property OdometerOut As Integer
    Public Property HatNumber As String
    Public Property OrderDate As Date
    Public Property LocationID As String
    Public Property Status As String
    Public Property OrderTotal As Double
    Public Property TaxTotal As Double
    Public Property BalanceDue As Double
    Public Property LaborTotal As Double
    Public Property PartsTotal As Double
    Public Property CollectedTotal As Double
    Public Property SubletTotal As Double
    Public Property Profit As Double
    Public Property HoursTotal As Double
    Public Property DiscountTotal As Double
    Public Property MiscTotal As Double
    Public Property Notes As String
    Public Property IsPosted As Boolean
    <ExcludeFromApiResponseAttribute>
    Public Property TechnicianEmployee As EmployeeItem
    <ExcludeFromApiResponseAttribute>
    Public Property ServiceWriterEmployee As EmployeeItem
    <ExcludeFromApiResponseAttribute>
    Public Property LineItems As List(Of LineItemItem)
    <ExcludeFromApiResponse>
    Public Property PromisedDateTime As Date = Nothing
    <ExcludeFromApiResponse>
    Public Property WorkflowSequence As Integer = 9999
    ''' <summary>
    ''' Computed on every read and never stored: an OrderTotal of 107.50 with a TaxTotal of 7.50
    ''' gives 100.00.
    ''' </summary>
    Public ReadOnly Property SubTotal As Double
        Get
            Return Me.OrderTotal - Me.TaxTotal
        End Get
    End Property

    ''' <summary>
    ''' Explicit defaults keep strings empty rather than Nothing. The other two constructors repeat
    ''' this list and then apply their arguments.
    ''' </summary>
    Public Sub New()
        Me.WorkOrderID = String.Empty
        Me.WorkOrderNumber = String.Empty
        Me.OdometerIn = 0
        Me.OdometerOut = 0
        Me.HatNumber = String.Empty
        Me.LocationID = String.Empty
        Me.Status = String.Empty
        Me.OrderTotal = 0
        Me.TaxTotal = 0
        Me.BalanceDue = 0
        Me.LaborTotal = 0
        Me.PartsTotal = 0
        Me.CollectedTotal = 0
        Me.SubletTotal = 0
        Me.Profit = 0
        Me.HoursTotal = 0
        Me.DiscountTotal = 0
        Me.MiscTotal = 0
        Notes = String.Empty
        IsPosted = False
        Me.TechnicianEmployee = New EmployeeItem()
        Me.ServiceWriterEmployee = New EmployeeItem()
        Me.LineItems = New List(Of LineItemItem)
    End Sub
    Public Sub New(WorkOrderID As String)
        Me.WorkOrderID = String.Empty
        Me.WorkOrderNumber = String.Empty
        Me.OdometerIn = 0
        Me.OdometerOut = 0
        Me.HatNumber = String.Empty
        Me.LocationID = String.Empty
        Me.Status = String.Empty
        Me.OrderTotal = 0
        Me.TaxTotal = 0
        Me.BalanceDue = 0
        Me.LaborTotal = 0
        Me.PartsTotal = 0
        Me.CollectedTotal = 0
        Me.SubletTotal = 0
        Me.Profit = 0
        Me.HoursTotal = 0
        Me.DiscountTotal = 0
        Me.MiscTotal = 0
        Notes = String.Empty
        IsPosted = False
        Me.TechnicianEmployee = New EmployeeItem()
        Me.ServiceWriterEmployee = New EmployeeItem()
        Me.LineItems = New List(Of LineItemItem)
        ' Assigned after the defaults so the argument replaces the empty ID set above.
        Me.WorkOrderID = WorkOrderID
    End Sub
    Public Sub New(WorkOrderID As String, LocationID As String)
        Me.WorkOrderID = String.Empty
        Me.WorkOrderNumber = String.Empty
        Me.OdometerIn = 0
        Me.OdometerOut = 0
        Me.HatNumber = String.Empty
        Me.LocationID = String.Empty
        Me.Status = String.Empty
        Me.OrderTotal = 0
        Me.TaxTotal = 0
        Me.BalanceDue = 0
        Me.LaborTotal = 0
        Me.PartsTotal = 0
        Me.CollectedTotal = 0
        Me.SubletTotal = 0
        Me.Profit = 0
        Me.HoursTotal = 0
        Me.DiscountTotal = 0
        Me.MiscTotal = 0
        Notes = String.Empty
        IsPosted = False
        Me.TechnicianEmployee = New EmployeeItem()
        Me.ServiceWriterEmployee = New EmployeeItem()
        Me.LineItems = New List(Of LineItemItem)
        Me.WorkOrderID = WorkOrderID
        Me.LocationID = LocationID
    End Sub
    ''' <summary>
    ''' A value outside the three members, such as an integer 5 cast to OrderType, falls through to
    ''' String.Empty. The short form below behaves the same way.
    ''' </summary>
    Public Shared Function OrderTypeToDescription(Type As OrderType) As String
        Select Case Type
            Case OrderType.Estimate : Return "Estimate"
            Case OrderType.Invoice : Return "Invoice"
            Case OrderType.RepairOrder : Return "Repair Order"
        End Select
        Return String.Empty
    End Function
    Public Shared Function OrderTypeToShortDescription(Type As OrderType) As String
        Select Case Type
            Case OrderType.Estimate : Return "EST"
            Case OrderType.Invoice : Return "INV"
            Case OrderType.RepairOrder : Return "RO"
        End Select
        Return String.Empty
    End Function
    ''' <summary>
    ''' For example, RepairOrder with number "1042" gives "RO #1042". An unmapped type leaves only "
    ''' #1042".
    ''' </summary>
    Public Overrides Function toString() As String
        Return WorkOrderItem.OrderTypeToShortDescription(Me.WorkOrderType) & " #" & Me.WorkOrderNumber
    End Function

    ''' <summary>
    ''' Returns the larger reading. An order with OdometerIn 52000 and OdometerOut still 0 reports
    ''' 52000, and equal readings return that same value.
    ''' </summary>
    Public Function GetOdometer() As Integer
        Return If(Me.OdometerIn > Me.OdometerOut, Me.OdometerIn, Me.OdometerOut)
    End Function
    ''' <summary>
    ''' Appends the location after a colon, so ID "A7" at location "L2" gives "A7:L2". VB string
    ''' comparison treats Nothing as equal to String.Empty, so a Nothing location also returns the
    ''' bare ID.
    ''' </summary>
    Public Function GetUniqueID() As String
        Dim UID = WorkOrderID
        If LocationID <> String.Empty Then UID &= ":" & LocationID
        Return UID
    End Function
    ''' <summary>
    ''' The service-history ID is WorkOrderID alone, without the location suffix that GetUniqueID
    ''' adds.
    ''' </summary>
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return WorkOrderID
    End Function

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        WorkOrderID = Id
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType() As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.WorkOrder
        End Get
    End Property

    ''' <summary>
    ''' Loads the header, then line items, then the customer with phones, then the vehicle with
    ''' recommendations, each straight from ShopManagement.Instance. It returns Nothing when the
    ''' order is not found and assigns only to the fetched copy, never to the argument.
    ''' </summary>
    Public Shared Function PopulateData(WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim filledWorkOrder As WorkOrderItem = ShopManagement.Instance.GetWorkOrder(WorkOrder)
        If filledWorkOrder Is Nothing Then Return Nothing
        filledWorkOrder.LineItems = ShopManagement.Instance.GetLineItems(filledWorkOrder)
        ' Each line item's WorkOrder link is cleared so items do not point back to the order that
        ' holds them.
        If Not filledWorkOrder.LineItems Is Nothing Then filledWorkOrder.LineItems.ForEach(Sub(x) x.WorkOrder = Nothing)
        If Not filledWorkOrder.Customer Is Nothing Then
            filledWorkOrder.Customer = ShopManagement.Instance.GetCustomer(filledWorkOrder.Customer)
            filledWorkOrder.Customer.Phones = ShopManagement.Instance.GetCustomerPhones(filledWorkOrder.Customer)
            ' Phones likewise drop their link to the customer that now owns them.
            If Not filledWorkOrder.Customer.Phones Is Nothing Then filledWorkOrder.Customer.Phones.ForEach(Sub(x) x.Customer = Nothing)
        End If
        If Not filledWorkOrder.Vehicle Is Nothing Then
            filledWorkOrder.Vehicle = ShopManagement.Instance.GetVehicle(filledWorkOrder.Vehicle)
            filledWorkOrder.Vehicle.Recommendations = ShopManagement.Instance.GetRecommendations(filledWorkOrder.Vehicle)
            filledWorkOrder.Vehicle.Customer = Nothing
        End If
        Return filledWorkOrder
    End Function

    ''' <summary>
    ''' The call to GetServiceHistoryId on the Object argument is late-bound at runtime after the
    ''' type check. Two orders with the same ID but different LocationID therefore compare equal.
    ''' </summary>
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not [GetType]() Is ServiceHistoryItem.[GetType]() Then
            Return False
        Else
            Return ServiceHistoryItem.GetServiceHistoryId = GetServiceHistoryId()
        End If
    End Function

    ''' <summary>
    ''' Compares the two JsonHelper serializations as whole strings, so any difference in serialized
    ''' property values makes the items unequal.
    ''' </summary>
    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not [GetType]() Is ServiceHistoryItem.[GetType]() Then
            Return False
        Else
            Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
        End If
    End Function

    ''' <summary>
    ''' Unlike the shared overload, this one delegates to each part's own PopulateData, so line
    ''' items, customer and vehicle are filled by their own rules. Line items are replaced in place
    ''' by index, and the list keeps its order.
    ''' </summary>
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Dim filledWorkOrder As WorkOrderItem = ShopManagement.Instance.GetWorkOrder(Me)
        If filledWorkOrder Is Nothing Then Return Nothing
        filledWorkOrder.LineItems = ShopManagement.Instance.GetLineItems(filledWorkOrder)
        If Not filledWorkOrder.LineItems Is Nothing Then
            For i As Integer = 0 To filledWorkOrder.LineItems.Count - 1
                filledWorkOrder.LineItems(i) = CType(filledWorkOrder.LineItems(i).PopulateData, LineItemItem)
            Next
        End If
        ' The customer is replaced by whatever its PopulateData returns, which can be Nothing.
        If Not filledWorkOrder.Customer Is Nothing Then filledWorkOrder.Customer = filledWorkOrder.Customer.PopulateData
        If Not filledWorkOrder.Vehicle Is Nothing Then
            filledWorkOrder.Vehicle = filledWorkOrder.Vehicle.PopulateData
            ' Cleared so the vehicle does not lead back to the customer that the order already
            ' holds. A vehicle that is not found is left as Nothing.
            If Not filledWorkOrder.Vehicle Is Nothing Then filledWorkOrder.Vehicle.Customer = Nothing
        End If
        Return filledWorkOrder
    End Function

    ''' <summary>
    ''' Performs no checks: every order, partner or not, gets String.Empty.
    ''' </summary>
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        ' Passes the concrete type to ServiceHistoryUtilities so the copy comes back as a
        ' WorkOrderItem.
        Return ServiceHistoryUtilities.CloneServiceHistory(Of WorkOrderItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        Return New KeyValuePair(Of String, String)(Me.WorkOrderID, Me.WorkOrderNumber)
    End Function
End Class

''' <summary>
''' The constructor creates the WorkOrder, Customer and Vehicle holders first, because the ID
''' properties below read and write straight through them and would fail on Nothing.
''' </summary>
Public Class WorkOrderSearchParameters
    Public Sub New()
        Me.WorkInProgress = False
        Me.UseAllLocations = False
        Me.WorkOrder = New WorkOrderItem()
        Me.Customer = New CustomerItem()
        Me.Vehicle = New VehicleItem()
        Me.IsStatusTracker = False
        Me.SearchText = String.Empty
    End Sub
    Public Function StartDateString() As String
        ' #12:00:00 AM# is the Date literal for Date.MinValue, the unset value. The string
        ' "1/1/1901" is converted to a Date at runtime for the comparison, and any earlier date
        ' yields an empty string instead of a short date.
        If StartDate <> #12:00:00 AM# AndAlso StartDate >= "1/1/1901" Then Return StartDate.ToShortDateString Else Return String.Empty
    End Function
    Public Function EndDateString() As String
        If EndDate <> #12:00:00 AM# AndAlso EndDate >= "1/1/1901" Then Return EndDate.ToShortDateString Else Return String.Empty
    End Function
    ''' <summary>
    ''' Has no field of its own: setting it writes into WorkOrder.WorkOrderID, and the other ID
    ''' properties map the same way onto their holders.
    ''' </summary>
    Public Property WorkOrderId As String
        Get
            Return Me.WorkOrder.WorkOrderID
        End Get
        Set(value As String)
            Me.WorkOrder.WorkOrderID = value
        End Set
    End Property
    Public Property WorkOrderLocationId As String
        Get
            Return Me.WorkOrder.LocationID
        End Get
        Set(value As String)
            Me.WorkOrder.LocationID = value
        End Set
    End Property
    Public Property CustomerId As String
        Get
            Return Me.Customer.CustomerID
        End Get
        Set(value As String)
            Me.Customer.CustomerID = value
        End Set
    End Property
    Public Property VehicleId As String
        Get
            Return Me.Vehicle.VehicleID
        End Get
        Set(value As String)
            Me.Vehicle.VehicleID = value
        End Set
    End Property
    Public Property WorkInProgress As Boolean
    Public Property StartDate As Date
    Public Property EndDate As Date
    Public Property UseAllLocations As Boolean
    ''' <summary>
    ''' Holders used by the pass-through ID properties. Replacing one with Nothing makes its
    ''' property throw.
    ''' </summary>
    Friend Property WorkOrder As WorkOrderItem
    Friend Property Customer As CustomerItem
    Friend Property Vehicle As VehicleItem
    Friend Property IsStatusTracker As Boolean
    Friend Property SearchText As String
End Class
