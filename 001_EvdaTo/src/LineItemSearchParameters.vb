''' <summary>
''' Collects the criteria for a line-item search: a work-in-progress flag, an all-locations flag, a
''' start and end date, and several identifiers. Each identifier property reads and writes straight
''' through to a Friend sub-object (WorkOrder, LineItem, Customer or Vehicle) that is created along
''' with the instance. For example, setting WorkOrderId to "A1" stores it in WorkOrder.WorkOrderID,
''' so other code in the assembly can pass that object on whole. StartDateString and EndDateString
''' turn the dates into current-culture short-date text. They return an empty string for any date
''' before 1/1/1901, which covers a Date never assigned and left at its default of 1/1/0001.
''' </summary>
Public Class LineItemSearchParameters
    Property WorkInProgress As Boolean = False
    Property StartDate As Date
    Property EndDate As Date
    Property UseAllLocations As Boolean = False

#Region "Convenience properties"
    Friend Property WorkOrder As WorkOrderItem = New WorkOrderItem
    Property WorkOrderId As String
        Get
            Return WorkOrder.WorkOrderID
        End Get
        Set(value As String)
            WorkOrder.WorkOrderID = value
        End Set
    End Property
    Property WorkOrderLocationId As String
        Get
            Return WorkOrder.LocationID
        End Get
        Set(value As String)
            WorkOrder.LocationID = value
        End Set
    End Property
#End Region

#Region "Convenience properties"
    Friend Property LineItem As LineItemItem = New LineItemItem
    Property LineItemId As String
        Get
            Return LineItem.LineItemID
        End Get
        Set(value As String)
            LineItem.LineItemID = value
        End Set
    End Property
#End Region

#Region "Convenience properties"
    Friend Property Customer As CustomerItem = New CustomerItem
    Property CustomerId As String
        Get
            Return Customer.CustomerID
        End Get
        Set(value As String)
            Customer.CustomerID = value
        End Set
    End Property
#End Region

#Region "Convenience properties"
    Friend Property Vehicle As VehicleItem = New VehicleItem
    Property VehicleId As String
        Get
            Return Vehicle.VehicleID
        End Get
        Set(value As String)
            Vehicle.VehicleID = value
        End Set
    End Property
    Property VIN As String
        Get
            Return Vehicle.VIN
        End Get
        Set(value As String)
            Vehicle.VIN = value
        End Set
    End Property
#End Region


#Region "Utility Functions"
    Public Function StartDateString() As String
        If (StartDate >= CDate("1/1/1901")) Then
            Return StartDate.ToShortDateString
        Else
            Return String.Empty
        End If
    End Function
    Public Function EndDateString() As String
        If (EndDate >= CDate("1/1/1901")) Then
            Return EndDate.ToShortDateString
        Else
            Return String.Empty
        End If
    End Function
#End Region

End Class
