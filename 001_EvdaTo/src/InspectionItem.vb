''' <summary>
''' One inspection with its groups, work order, customer, vehicle and technician, plus totals per
''' result color, an odometer reading and start and end times. The members marked with
''' ExcludeFromApiResponseAttribute hold the nested objects and the counts.
''' </summary>
Public Class InspectionItem
    ''' <summary>
    ''' This is a String here, while InspectionGroupItem stores its MPIHeaderID as an Integer.
    ''' </summary>
    Public MPIHeaderID As String
    Public Title As String
    <ExcludeFromApiResponseAttribute>
    Public Property GroupCount As Integer = -1
    <ExcludeFromApiResponseAttribute>
    Public Property PointCount As Integer = -1
    <ExcludeFromApiResponseAttribute>
    Public Property [Groups] As New List(Of InspectionGroupItem)
    Public Property [MPIID] As Integer = -1
    <ExcludeFromApiResponseAttribute>
    Public Property WorkOrder() As New WorkOrderItem
    <ExcludeFromApiResponseAttribute>
    Public Property Customer() As New CustomerItem
    <ExcludeFromApiResponseAttribute>
    Public Property Vehicle() As New VehicleItem
    Public Odometer As Integer
    Public GreenTotal As Integer
    Public YellowTotal As Integer
    Public RedTotal As Integer
    Public NoneTotal As Integer
    <ExcludeFromApiResponseAttribute>
    Public Property Technician() As EmployeeItem
    Public DateTimeStamp As Date
    Public OrderTotalBeforeInspection As Decimal
    Public Status As String = String.Empty
    Public StartDateTime As Date
    Public EndDateTime As Date
    Public OrderRevisionID As String
End Class
