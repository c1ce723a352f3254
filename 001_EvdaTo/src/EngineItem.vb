''' <summary>
''' Engine specification record that takes part in service history through IServiceHistory. Its
''' identity is the integer EngineId: GetServiceHistoryId returns it as a string,
''' SetServiceHistoryId sets it from a string, and Equals and toKeyValuePair both use it. Equals
''' matches on that id alone, while DetailEquals compares the full JSON serialization of both
''' objects, so two items can be equal and still differ in detail. Cloning is handed to
''' ServiceHistoryUtilities with the IsPopulated flag passed through, and PopulateData returns the
''' same instance without loading anything.
''' </summary>
<Serializable> _
Public Class EngineItem
    Implements IServiceHistory
    Public Property EngineId As Integer = 0
    Public Property DisplacementCID As Double = 0
    Public Property DisplacementLiters As Double = 0
    Public Property NumberOfCylinders As Integer = 0
    Public Property ValvesPerCylinder As Integer = 0
    Public Property FuelDeliveryMethodType As String = String.Empty
    Public Property FuelType As String = String.Empty
    Public Property FuelControlType As String = String.Empty
    Public Property HeadConfigurationType As String = String.Empty
    Public Property BoostType As String = String.Empty
    Public Property IgnitionSystem As String = String.Empty
    Public Property VinCode As String = String.Empty
    Public Property FuelSystem As String = String.Empty
    Public Property BlockConfiguration As String = String.Empty
    Public Property FuelSystemConfiguration As String = String.Empty

    ''' <summary>
    ''' A new GUID is generated for each instance when it is constructed; neither Equals nor the
    ''' service history id uses it.
    ''' </summary>
    Private _UniqueID As String = Guid.NewGuid.ToString

    Public Function UniqueID() As String
        Return _UniqueID
    End Function

    Public Sub New()
    End Sub

    Public Sub New(EngineId As Integer)
        Me.EngineId = EngineId
    End Sub

    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        ' The Integer is converted to a string implicitly, so EngineId 42 gives "42".
        Return EngineId
    End Function

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        ' The string is converted to Integer implicitly, so a non-numeric Id fails at runtime
        ' instead of being rejected here.
        EngineId = Id
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType() As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Engine
        End Get
    End Property

    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        ' The runtime types must match exactly, so an instance of any subclass never equals an
        ' EngineItem, and the reverse holds too.
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then
            Return False
        End If
        ' ServiceHistoryItem is typed Object, so this call is bound late at runtime and then
        ' compares the two id strings.
        Return ServiceHistoryItem.GetServiceHistoryId() = GetServiceHistoryId()
    End Function

    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType() Then
            Return False
        End If
        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function

    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function

    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim Msg = ""

        Return Msg.Trim
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of EngineItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' The key and the value are both the id text, so EngineId 42 gives ("42", "42").
        Return New KeyValuePair(Of String, String)(EngineId, EngineId)
    End Function
End Class
