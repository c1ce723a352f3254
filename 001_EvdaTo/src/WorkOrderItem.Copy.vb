Imports System.Security.Principal
<Serializable()> _
Public Class WorkOrderItem
    Implements IServiceHistory

    Public Enum OrderType
        Estimate
        RepairOrder
        Invoice
    End Enum

    Public Property WorkOrderID As String = String.Empty
    Public Property WorkOrderNumber As String = String.Empty
    Public Property WorkOrderType As OrderType
    <ExcludeFromApiResponse> _
    Public Property Customer As CustomerItem
    <ExcludeFromApiResponse> _
    Public Property Vehicle As VehicleItem
    Public Property OdometerIn As Integer = 0
    Public Property OdometerOut As Integer = 0
    Public Property HatNumber As String = String.Empty
    Public Property OrderDate As Date
    Public Property LocationID As String = String.Empty
    Public Property Status As String = String.Empty
    Public Property OrderTotal As Double = 0
    Public Property TaxTotal As Double = 0
    Public Property BalanceDue As Double = 0
    Public Property LaborTotal As Double = 0
    Public Property PartsTotal As Double = 0
    Public Property CollectedTotal As Double = 0
    Public Property SubletTotal As Double = 0
    Public Property Profit As Double = 0
    Public Property HoursTotal As Double = 0
    Public Property DiscountTotal As Double = 0
    Public Property MiscTotal As Double = 0
    Public Property Notes As String = String.Empty
    Public Property IsPosted As Boolean = False
    <ExcludeFromApiResponse>
    Public Property TechnicianEmployee As EmployeeItem = New EmployeeItem
    <ExcludeFromApiResponse>
    Public Property ServiceWriterEmployee As EmployeeItem = New EmployeeItem
    <ExcludeFromApiResponse> _
    Public Property LineItems As List(Of LineItemItem) = New List(Of LineItemItem)

    <ExcludeFromApiResponse>
    Public Property PromisedDateTime As Date = Nothing

    <ExcludeFromApiResponse>
    Public Property WorkflowSequence As Integer = 9999

    Public Sub New()

    End Sub

    Public Sub New(ByVal WorkOrderID As String)
        Me.WorkOrderID = WorkOrderID
    End Sub

    Public Sub New(ByVal WorkOrderID As String, ByVal LocationID As String)
        Me.WorkOrderID = WorkOrderID
        Me.LocationID = LocationID
    End Sub

    ''' <summary>
    ''' A value outside the three cases falls through to an empty string.
    ''' </summary>
    Public Shared Function OrderTypeToDescription(ByVal Type As OrderType) As String
        Select Case Type
            Case OrderType.Estimate
                Return "Estimate"
            Case OrderType.Invoice
                Return "Invoice"
            Case OrderType.RepairOrder
                Return "Repair Order"
        End Select
        Return String.Empty
    End Function

    Public Shared Function OrderTypeToShortDescription(ByVal Type As OrderType) As String
        Select Case Type
            Case OrderType.Estimate
                Return "EST"
            Case OrderType.Invoice
                Return "INV"
            Case OrderType.RepairOrder
                Return "RO"
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' An invoice numbered "1042" gives "INV #1042".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return OrderTypeToShortDescription(WorkOrderType) & " #" & WorkOrderNumber
    End Function

    ''' <summary>
    ''' Returns the larger of the two readings, e.g. 52,000 in and 0 out (not yet recorded) gives
    ''' 52,000.
    ''' </summary>
    Public Function GetOdometer() As Integer
        Return If(OdometerIn > OdometerOut, OdometerIn, OdometerOut)
    End Function

    ''' <summary>
    ''' The location is appended only when set, e.g. "123" and "7" give "123:7" while "123" with no
    ''' location stays "123"; a Nothing location compares equal to String.Empty in VB and also adds
    ''' nothing.
    ''' </summary>
    Public Function GetUniqueID() As String
        Dim UniqueId As String = WorkOrderID
        If LocationID <> String.Empty Then
            UniqueId = UniqueId & ":" & LocationID
        End If
        Return UniqueId
    End Function

    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return WorkOrderID
    End Function

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        WorkOrderID = Id
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.WorkOrder
        End Get
    End Property

    ''' <summary>
    ''' Loads the stored order, its lines, customer with phones, and vehicle with recommendations.
    ''' Each child's link back to its parent is cleared, so the loaded graph only points downward
    ''' from the order.
    ''' </summary>
    Public Shared Function PopulateData(ByVal WorkOrder As WorkOrderItem) As WorkOrderItem
        Dim PopulatedWorkOrder As WorkOrderItem = ShopManagement.Instance.GetWorkOrder(WorkOrder)
        If PopulatedWorkOrder Is Nothing Then Return Nothing

        PopulatedWorkOrder.LineItems = ShopManagement.Instance.GetLineItems(PopulatedWorkOrder)

        If PopulatedWorkOrder.LineItems IsNot Nothing Then
            PopulatedWorkOrder.LineItems.ForEach(Sub(x) x.WorkOrder = Nothing)
        End If

        If PopulatedWorkOrder.Customer IsNot Nothing Then
            ' The lookup result replaces the customer and may be Nothing, in which case phones are
            ' not loaded.
            PopulatedWorkOrder.Customer = ShopManagement.Instance.GetCustomer(PopulatedWorkOrder.Customer)
            If PopulatedWorkOrder.Customer IsNot Nothing Then
                PopulatedWorkOrder.Customer.Phones = ShopManagement.Instance.GetCustomerPhones(PopulatedWorkOrder.Customer)
                If PopulatedWorkOrder.Customer.Phones IsNot Nothing Then
                    PopulatedWorkOrder.Customer.Phones.ForEach(Sub(x) x.Customer = Nothing)
                End If
            End If
        End If

        If PopulatedWorkOrder.Vehicle IsNot Nothing Then
            PopulatedWorkOrder.Vehicle = ShopManagement.Instance.GetVehicle(PopulatedWorkOrder.Vehicle)
            If PopulatedWorkOrder.Vehicle IsNot Nothing Then
                PopulatedWorkOrder.Vehicle.Recommendations = ShopManagement.Instance.GetRecommendations(PopulatedWorkOrder.Vehicle)
                ' The vehicle's customer is dropped; the order's own Customer is the one kept.
                PopulatedWorkOrder.Vehicle.Customer = Nothing
            End If
        End If

        Return PopulatedWorkOrder
    End Function

    ''' <summary>
    ''' Equality is by WorkOrderID only, so an edited copy still equals the stored order;
    ''' DetailEquals compares the full serialized state.
    ''' </summary>
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then Return False

        Return ServiceHistoryItem.GetServiceHistoryId = Me.GetServiceHistoryId

    End Function

    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then Return False

        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function

    ''' <summary>
    ''' Returns Nothing when the order cannot be found. Customer and vehicle are replaced by their
    ''' own populated versions.
    ''' </summary>
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Dim PopulatedWorkOrder As WorkOrderItem = ShopManagement.Instance.GetWorkOrder(Me)
        If PopulatedWorkOrder IsNot Nothing Then
            PopulatedWorkOrder.LineItems = ShopManagement.Instance.GetLineItems(PopulatedWorkOrder)
            If PopulatedWorkOrder.LineItems IsNot Nothing Then
                For i As Integer = 0 To PopulatedWorkOrder.LineItems.Count - 1
                    PopulatedWorkOrder.LineItems(i) = PopulatedWorkOrder.LineItems(i).PopulateData
                Next
            End If
            If PopulatedWorkOrder.Customer IsNot Nothing Then
                PopulatedWorkOrder.Customer = PopulatedWorkOrder.Customer.PopulateData
            End If
            If PopulatedWorkOrder.Vehicle IsNot Nothing Then
                PopulatedWorkOrder.Vehicle = PopulatedWorkOrder.Vehicle.PopulateData
                ' PopulateData on the vehicle may return Nothing, so it is checked again before
                ' clearing its customer.
                If PopulatedWorkOrder.Vehicle IsNot Nothing Then
                    PopulatedWorkOrder.Vehicle.Customer = Nothing
                End If
            End If
            Return PopulatedWorkOrder
        Else
            Return Nothing
        End If
    End Function

    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of WorkOrderItem)(Me, IsPopulated)
    End Function

    ''' <summary>
    ''' Key is the internal id and value is the order number shown to users.
    ''' </summary>
    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        Return New KeyValuePair(Of String, String)(WorkOrderID, WorkOrderNumber)
    End Function

    ''' <summary>
    ''' Amount before tax, e.g. an OrderTotal of 108 with a TaxTotal of 8 gives 100.
    ''' </summary>
    Public ReadOnly Property SubTotal As Double
        Get
            Return OrderTotal - TaxTotal
        End Get
    End Property
End Class
