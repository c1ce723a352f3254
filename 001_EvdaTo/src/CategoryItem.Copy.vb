''' <summary>
''' Category entry in service history. CategoryID is its service history ID.
''' </summary>
<Serializable>
Public Class CategoryItem
    Implements IServiceHistory

    Property CategoryID As String
    Property Category As String

    Sub New()
        CategoryID = String.Empty
        Category = String.Empty
    End Sub
    ''' <summary>
    ''' Key becomes CategoryID and Value becomes Category. A default pair leaves both Nothing,
    ''' replacing the empty defaults.
    ''' </summary>
    Sub New(CategoryKeyValuePair As KeyValuePair(Of String, String))
        CategoryID = String.Empty
        Category = String.Empty
        CategoryID = CategoryKeyValuePair.Key
        Category = CategoryKeyValuePair.Value
    End Sub
    Public ReadOnly Property ServiceHistoryObjectType() As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Category
        End Get
    End Property
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return Me.CategoryID
    End Function
    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        Me.CategoryID = Id
    End Sub
    ''' <summary>
    ''' Same type and ID counts as equal even if the Category text differs. DetailEquals compares
    ''' the full serialized content.
    ''' </summary>
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Not Me.[GetType]() Is ServiceHistoryItem.[GetType]() Then
            Return False
        End If
        Return ServiceHistoryItem.GetServiceHistoryId = Me.GetServiceHistoryId
    End Function
    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Not Me.[GetType]() Is ServiceHistoryItem.[GetType]() Then
            Return False
        End If
        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function
    ''' <summary>
    ''' Has no nested objects to load, so it returns itself.
    ''' </summary>
    Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function
    ''' <summary>
    ''' Never reports a problem; the result is always an empty string.
    ''' </summary>
    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim ValidationMessage As String = String.Empty
        Return ValidationMessage.Trim
    End Function
    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of CategoryItem)(Me, IsPopulated)
    End Function
    ''' <summary>
    ''' Uses the same mapping as the pair constructor, so a pair round-trips.
    ''' </summary>
    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        Return New KeyValuePair(Of String, String)(Me.CategoryID, Me.Category)
    End Function

End Class
