''' <summary>
''' Represents a service recommendation as one IServiceHistory entry, keyed by RecommendationID.
''' Equals identifies an entry by its vehicle id and recommendation id together. DetailEquals
''' compares the full JSON serialization. IsValid gathers every failing rule into one message
''' string, and Clone delegates to ServiceHistoryUtilities.
''' </summary>
<Serializable>
Public Class RecommendationItem
    Implements IServiceHistory
    Public Property RecommendationID As String
    <ExcludeFromApiResponse> Public Property Customer As CustomerItem
    <ExcludeFromApiResponse> Public Property Vehicle As VehicleItem
    <ExcludeFromApiResponse> Public Property WorkOrder As WorkOrderItem
    Public Property CategoryID As String = String.Empty
    Public Property Category As String = String.Empty
    ''' <summary>
    ''' Nothing for a Date is Date.MinValue, which IsValid rejects because it falls before 2000.
    ''' </summary>
    Public Property RecommendDate As Date = Nothing
    Public Property RecommendText As String = String.Empty
    <ExcludeFromApiResponse> Public Property CannedJob As CannedJobItem = Nothing
    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0.
    ''' </summary>
    Public Property RecommendOdometer As Integer = Nothing
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return RecommendationID
    End Function
    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        RecommendationID = Id
    End Sub
    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Recommendation
        End Get
    End Property
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        ' The runtime types must match exactly, so a subclass instance is never equal to a
        ' RecommendationItem.
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then Return False
        Dim Recommendation As RecommendationItem = TryCast(ServiceHistoryItem, RecommendationItem)
        If Recommendation Is Nothing Then Return False
        ' Each side builds "vehicleId|recommendationId". When Vehicle is Nothing, its part
        ' concatenates as empty, so two vehicle-less items with id "R1" both yield "|R1" and
        ' compare equal.
        Return (Recommendation.Vehicle?.GetServiceHistoryId & "|" & Recommendation.GetServiceHistoryId = Vehicle?.GetServiceHistoryId & "|" & GetServiceHistoryId)
    End Function
    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then Return False
        Return (JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me))
    End Function
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        ' No loading takes place; the item counts as already populated.
        Return Me
    End Function
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim Errors As String = String.Empty
        ' The text literal is converted to a Date for the comparison.
        If RecommendDate < "1/1/2000" Then Errors = "Recommendation date must be specified."
        If Category = String.Empty AndAlso CategoryID = String.Empty Then Errors &= " A category must be selected."
        ' A customer may come either directly or through Vehicle.Customer. The error is added only
        ' when neither source has a non-empty CustomerID.
        If (Customer Is Nothing OrElse (Customer IsNot Nothing And Customer.CustomerID = String.Empty)) AndAlso
                (Vehicle Is Nothing OrElse (Vehicle IsNot Nothing And Vehicle.Customer Is Nothing) OrElse (Vehicle IsNot Nothing And Vehicle.Customer IsNot Nothing And Vehicle.Customer.CustomerID = String.Empty)) Then Errors &= " A customer must be selected."
        If Vehicle Is Nothing OrElse (Vehicle IsNot Nothing And Vehicle.VehicleID = String.Empty) Then Errors &= " A vehicle must be selected."
		If RecommendText = String.Empty Then Errors &= " Recommendation text cannot be blank."
		' Each message after the first starts with a space, and Trim removes the leading one when
		' the date check passed. An empty result means the item is valid.
		Return Errors.Trim
    End Function
	Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
		Return ServiceHistoryUtilities.CloneServiceHistory(Me, IsPopulated)
	End Function
    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' Pairs the id with the text, for example for list display.
        Return New KeyValuePair(Of String, String)(RecommendationID, RecommendText)
    End Function
End Class
