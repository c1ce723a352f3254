<Serializable()>
Public Class LineItemEmployeeItem
    Implements IServiceHistory

    Public Property LineItemEmployeeID As String = String.Empty
    ''' <summary>
    ''' The parent is left out of API responses. LineItemItem holds this type in LineItemEmployees,
    ''' so the two refer to each other.
    ''' </summary>
    <ExcludeFromApiResponse()>
    Public Property LineItem As LineItemItem = New LineItemItem
    Public Property Employee As EmployeeItem = New EmployeeItem
    Public Property LaborCost As Decimal = 0
    Public Property AssignedHours As Decimal = 0
    Public Property ActualHours As Decimal = 0

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.LineItemEmployee
        End Get
    End Property

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        LineItemEmployeeID = Id
    End Sub

    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return LineItemEmployeeID
    End Function

    ''' <summary>
    ''' Full-content check on the serialized JSON, so edited labor figures count as a change.
    ''' </summary>
    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then
            Return False
        End If
        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function

    ''' <summary>
    ''' Identity check: matches when the parent line item ID and this ID are equal, e.g. "L3|E7".
    ''' Labor figures and the employee are ignored. Because it is Private and Shadows, it runs only
    ''' through IServiceHistory, and Object.Equals keeps reference equality.
    ''' </summary>
    Private Shadows Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then
            Return False
        End If
        Dim lieComp As LineItemEmployeeItem = TryCast(ServiceHistoryItem, LineItemEmployeeItem)
        If lieComp Is Nothing Then Return False
        Dim liid1 = lieComp.LineItem.GetServiceHistoryId() + "|" + lieComp.GetServiceHistoryId
        Dim liid2 = Me.LineItem.GetServiceHistoryId() + "|" + Me.GetServiceHistoryId
        Return liid1 = liid2
    End Function

    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function

    ''' <summary>
    ''' No rules are checked, so the result is always an empty string.
    ''' </summary>
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of LineItemEmployeeItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        Return New KeyValuePair(Of String, String)(LineItemEmployeeID, Employee.Name)
    End Function
End Class
