''' <summary>
''' Represents one work order line with its pricing, part and tire details, and takes part in
''' service history through IServiceHistory. Equals matches on the work order and line item IDs
''' only. DetailEquals compares the full serialized content. PopulateData fills LineItemEmployees
''' from ShopManagement, and Clone hands copying to ServiceHistoryUtilities.
''' </summary>
<Serializable()>
Public Class LineItemItem
    Implements IServiceHistory

    Sub New()
    End Sub

    Public ReadOnly Property TypeName As String
        Get
            ' A new item's LineType defaults to the first enum member, so TypeName reads Unknown
            ' until LineType is set.
            Return LineType.ToString
        End Get
    End Property

    Public Property LineItemID As String = String.Empty
    Public Property LineType As LineItemType
    Public Property SequenceNumber As Integer = 0
    Public Property Description As String = String.Empty
    Public Property WorkPerformed As String = String.Empty

    Public Property Quantity As Decimal = 0
    Public Property Cost As Decimal = 0
    Public Property TotalSale As Decimal = 0
    Public Property UnitSale As Decimal = 0

    ''' <summary>
    ''' Unlike the other strings, this has no default, so it stays Nothing until assigned.
    ''' </summary>
    Public Property PartNumber As String
    Public Property Hours As Decimal = 0
    Public Property Category As String = String.Empty
    Public Property CategoryID As String = String.Empty

    Public Property Vendor As String = String.Empty
    Public Property Manufacturer As String = String.Empty

    Public Property IsTire As Boolean = False
    Public Property PartCode As String = String.Empty

    Public Property Account As String = String.Empty
    Public Property Size As String = String.Empty 'TIRE

    <ExcludeFromApiResponse()>
    Public Property WorkOrder As WorkOrderItem = New WorkOrderItem
    <ExcludeFromApiResponse()>
    Public Property LineItemEmployees As New List(Of LineItemEmployeeItem)

    ''' <summary>
    ''' Unknown must stay first, because as the zero value it is the default for LineType.
    ''' </summary>
    Public Enum LineItemType
        Unknown
        Labor
        Part
        Note
        Sublet
        Fee
    End Enum

    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return LineItemID
    End Function

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        LineItemID = Id
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.LineItem
        End Get
    End Property

    ''' <summary>
    ''' The identity key is the work order ID, a pipe, then the line item ID. For example, work
    ''' order W1 with item L3 gives W1|L3. A missing WorkOrder gives |L3, which never matches the
    ''' same item under W1. Pricing and description are ignored.
    ''' </summary>
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then
            Return False
        End If
        Dim liComp As LineItemItem = TryCast(ServiceHistoryItem, LineItemItem)
        If liComp Is Nothing Then Return False
        Dim woid1 = If(liComp.WorkOrder Is Nothing, String.Empty, liComp.WorkOrder.GetServiceHistoryId())
        Dim woid2 = If(Me.WorkOrder Is Nothing, String.Empty, Me.WorkOrder.GetServiceHistoryId())
        Dim liid1 = woid1 + "|" + liComp.GetServiceHistoryId
        Dim liid2 = woid2 + "|" + Me.GetServiceHistoryId
        Return liid1 = liid2
    End Function

    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then
            Return False
        End If
        ' Compares every serialized field, so any edit counts as different, not only an ID change.
        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function

    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        ' Replaces the list outright rather than merging, then returns this same instance.
        Me.LineItemEmployees = ShopManagement.Instance.GetLineItemEmployees(Me)
        Return Me
    End Function

    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        ' Passes the concrete type and the IsPopulated flag to the shared clone utility.
        Return ServiceHistoryUtilities.CloneServiceHistory(Of LineItemItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' Pairs the ID with Description, not with TypeName.
        Return New KeyValuePair(Of String, String)(LineItemID, Description)
    End Function

End Class
