''' <summary>
''' Serializable engine record used as a service-history object. Identity for Equals is EngineId;
''' _UniqueID is a separate per-instance GUID.
''' </summary>
<Serializable()>
Public Class EngineItem
    Implements IServiceHistory
    Private _UniqueID As String
    Public Sub New()
        EngineId = 0
        DisplacementCID = 0
        DisplacementLiters = 0
        NumberOfCylinders = 0
        ValvesPerCylinder = 0
        FuelDeliveryMethodType = String.Empty
        FuelType = String.Empty
        FuelControlType = String.Empty
        HeadConfigurationType = String.Empty
        BoostType = String.Empty
        IgnitionSystem = String.Empty
        VinCode = String.Empty
        FuelSystem = String.Empty
        BlockConfiguration = String.Empty
        FuelSystemConfiguration = String.Empty
        _UniqueID = Guid.NewGuid().ToString()
    End Sub
    ''' <summary>
    ''' Fields are reset first and EngineId is assigned last, so the parameter wins over the zero
    ''' default.
    ''' </summary>
    Public Sub New(ByVal EngineId As Integer)
        Me.EngineId = 0
        DisplacementCID = 0
        DisplacementLiters = 0
        NumberOfCylinders = 0
        ValvesPerCylinder = 0
        FuelDeliveryMethodType = String.Empty
        FuelType = String.Empty
        FuelControlType = String.Empty
        HeadConfigurationType = String.Empty
        BoostType = String.Empty
        IgnitionSystem = String.Empty
        VinCode = String.Empty
        FuelSystem = String.Empty
        BlockConfiguration = String.Empty
        FuelSystemConfiguration = String.Empty
        _UniqueID = Guid.NewGuid().ToString()
        Me.EngineId = EngineId
    End Sub

    ''' <summary>
    ''' The Integer id is returned as text, e.g. 42 becomes "42".
    ''' </summary>
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return EngineId
    End Function

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        ' CInt throws on non-numeric text, so only ids produced by GetServiceHistoryId round-trip.
        EngineId = CInt(Id)
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Engine
        End Get
    End Property
    ''' <summary>
    ''' Equality uses only the id, so two engines with the same EngineId but different specs are
    ''' equal. The exact runtime type must match, so a subclass never equals a base instance.
    ''' </summary>
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType Then Return False
        Return ServiceHistoryItem.GetServiceHistoryId = GetServiceHistoryId()
    End Function
    ''' <summary>
    ''' Unlike Equals, this compares the whole JSON serialization, so any differing property makes
    ''' the items unequal.
    ''' </summary>
    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.GetType() Is ServiceHistoryItem.GetType Then Return False
        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function
    ''' <summary>
    ''' No rules are checked and IsPartner is ignored, so this always returns an empty string.
    ''' </summary>
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim Result As String = String.Empty
        Return Result.Trim()
    End Function
    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Me, IsPopulated)
    End Function
    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' Key and value are both the id as text, e.g. 42 gives ("42", "42").
        Return New KeyValuePair(Of String, String)(EngineId, EngineId)
    End Function

    Public Property EngineId As Integer
    Public Property DisplacementCID As Double
    Public Property DisplacementLiters As Double
    Public Property NumberOfCylinders As Integer
    Public Property ValvesPerCylinder As Integer
    Public Property FuelDeliveryMethodType As String
    Public Property FuelType As String
    Public Property FuelControlType As String
    Public Property HeadConfigurationType As String
    Public Property BoostType As String
    Public Property IgnitionSystem As String
    Public Property VinCode As String
    Public Property FuelSystem As String
    Public Property BlockConfiguration As String
    Public Property FuelSystemConfiguration As String

    ''' <summary>
    ''' Two instances with the same EngineId still get different values here.
    ''' </summary>
    Public Function UniqueID() As String
        Return _UniqueID
    End Function
End Class
