''' <summary>
''' Holds one inspection with its groups, work order, customer, vehicle, technician and per-color
''' totals. Each member marked ExcludeFromApiResponse is a nested object, list or count, and the
''' unmarked ones are scalar header, timing and total values.
''' </summary>
Public Class InspectionItem
    Public MPIHeaderID As String
    Public Title As String
    ''' <summary>
    ''' GroupCount and PointCount start at -1, which keeps them apart from a counted zero, and they
    ''' are stored separately from the length of Groups.
    ''' </summary>
    <ExcludeFromApiResponse> Public Property GroupCount As Integer = -1
    <ExcludeFromApiResponse> Public Property PointCount As Integer = -1
    <ExcludeFromApiResponse> Public Property Groups As New List(Of InspectionGroupItem)
    Public Property MPIID As Integer = -1
    <ExcludeFromApiResponse> Public Property WorkOrder As New WorkOrderItem()
    <ExcludeFromApiResponse> Public Property Customer As New CustomerItem()
    <ExcludeFromApiResponse> Public Property Vehicle As New VehicleItem()
    Public Odometer As Integer
    Public GreenTotal As Integer
    Public YellowTotal As Integer
    Public RedTotal As Integer
    ''' <summary>
    ''' Unlike WorkOrder, Customer and Vehicle, Technician has no initializer, so it is Nothing
    ''' until assigned.
    ''' </summary>
    <ExcludeFromApiResponse> Public Property Technician As EmployeeItem
    Public DateTimeStamp As DateTime
    Public OrderTotalBeforeInspection As Decimal
    Public Status As String = String.Empty
    Public StartDateTime As DateTime
    Public EndDateTime As DateTime
    Public OrderRevisionID As String

    Public Sub New()
    End Sub
End Class
