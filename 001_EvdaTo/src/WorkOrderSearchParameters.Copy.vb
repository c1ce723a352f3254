''' <summary>
''' Holds work order search criteria: a work-in-progress flag, a date range, an all-locations flag,
''' and IDs for a work order, its location, a customer and a vehicle. The four ID properties read
''' and write straight through to WorkOrderItem, CustomerItem and VehicleItem instances that
''' property initializers create, so those holders exist from construction onward. StartDateString
''' and EndDateString return short date text only for a set date on or after 1/1/1901, and
''' String.Empty otherwise. The Friend flags and SearchText start as False and String.Empty.
''' </summary>
Public Class WorkOrderSearchParameters

    Public Property WorkInProgress As Boolean = False


    Public Property StartDate As Date

    Public Property EndDate As Date
    Public Function StartDateString() As String
        If StartDate = Nothing OrElse StartDate < CDate("1/1/1901") Then Return String.Empty Else Return StartDate.ToShortDateString
    End Function
    Public Function EndDateString() As String
        If EndDate = Nothing OrElse EndDate < CDate("1/1/1901") Then Return String.Empty Else Return EndDate.ToShortDateString
    End Function

    Public Property UseAllLocations As Boolean = False

    Public Sub New()

    End Sub

#Region "Internal Properties"
    Public Property WorkOrderId As String
        Get
            Return WorkOrder.WorkOrderID
        End Get
        Set(value As String)
            WorkOrder.WorkOrderID = value
        End Set
    End Property

    Public Property WorkOrderLocationId As String
        Get
            Return WorkOrder.LocationID
        End Get
        Set(value As String)
            WorkOrder.LocationID = value
        End Set
    End Property

    Public Property CustomerId As String
        Get
            Return Customer.CustomerID
        End Get
        Set(value As String)
            Customer.CustomerID = value
        End Set
    End Property

    Public Property VehicleId As String
        Get
            Return Vehicle.VehicleID
        End Get
        Set(value As String)
            Vehicle.VehicleID = value
        End Set
    End Property

    Friend Property WorkOrder As New WorkOrderItem
    Friend Property Customer As New CustomerItem
    Friend Property Vehicle As New VehicleItem
    Friend Property IsStatusTracker As Boolean = False

    Friend Property SearchText As String = String.Empty

#End Region
End Class
