''' <summary>
''' Groups a work order and a line item used as search criteria.
''' </summary>
Public Class LineItemEmployeeSearchParameters
    Friend Property WorkOrder As WorkOrderItem = New WorkOrderItem
    Friend Property LineItem As LineItemItem = New LineItemItem
End Class
