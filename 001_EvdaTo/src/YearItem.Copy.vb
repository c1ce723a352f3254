''' <summary>
''' Wraps a year number as a service-history item whose identity is the Year itself. Either
''' constructor gives each instance a fresh GUID, which UniqueID returns and which is not tied to
''' Year, so two items for the same year compare Equal yet keep different UniqueID values. Year is
''' converted implicitly to text for GetServiceHistoryId and toKeyValuePair, and back from text in
''' SetServiceHistoryId, so a non-numeric Id fails there. Equals checks the runtime type and then
''' calls the other object's GetServiceHistoryId late-bound, while DetailEquals compares JsonHelper
''' serializations. PopulateData returns the same instance without a lookup, and IsValid performs no
''' checks.
''' </summary>
<Serializable> _
Public Class YearItem
    Implements IServiceHistory

    Public Sub New()
        _UniqueID = Guid.NewGuid.ToString
    End Sub

    Public Sub New(ByVal Year As Integer)
        _UniqueID = Guid.NewGuid.ToString
        Me.Year = Year
    End Sub

    Public Property Year As Integer

    Private _UniqueID As String
    Public Function UniqueID() As String
        Return _UniqueID
    End Function

    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return Year
    End Function

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        Year = Id
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Year
        End Get
    End Property

    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then Return False

        Return ServiceHistoryItem.GetServiceHistoryId = Me.GetServiceHistoryId
    End Function

    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType Is ServiceHistoryItem.GetType Then Return False

        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function

    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function

    Public Overloads Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return "".Trim
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of YearItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        Return New KeyValuePair(Of String, String)(Year, Year)
    End Function
End Class
