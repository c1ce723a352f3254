' Wraps a year number as a service-history item whose identity is the Year itself. Each instance
' also gets its own GUID text at creation, independent of Year, which UniqueID returns. The ID
' methods convert Year to and from text, Equals compares those ID strings after a runtime type
' check, and PopulateData returns the instance unchanged with nothing further to load.
Imports Newtonsoft.Json

<Serializable()>
Public Class YearItem
    Implements IServiceHistory
    Public Property Year As Integer = 0

    ''' <summary>
    ''' The field initializer runs under both constructors, so two items for the same year are Equal
    ''' yet have different UniqueID values.
    ''' </summary>
    Private _UniqueID As String = Guid.NewGuid().ToString()
    Public Function UniqueID() As String
        Return Me._UniqueID
    End Function

    Public Sub New()
    End Sub

    Public Sub New(Year As Integer)
        Me.Year = Year
    End Sub

    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return CStr(Year)
    End Function

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        ' CInt throws on non-numeric text and rounds fractional text, so "7.5" stores 8.
        Year = CInt(Id)
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType() As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Year
        End Get
    End Property

    ''' <summary>
    ''' Identity is the year text alone, so YearItem(7) equals any other YearItem(7).
    ''' </summary>
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not [GetType]() Is ServiceHistoryItem.[GetType]() Then
            Return False
        Else
            Return ServiceHistoryItem.GetServiceHistoryId = GetServiceHistoryId()
        End If
    End Function

    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not [GetType]() Is ServiceHistoryItem.[GetType]() Then
            Return False
        Else
            Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
        End If
    End Function

    ''' <summary>
    ''' Has no related data to fetch, so it returns this same instance rather than a new one.
    ''' </summary>
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function

    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of YearItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' Both key and value are the Year converted to text.
        Return New KeyValuePair(Of String, String)(Me.Year, Me.Year)
    End Function
End Class
