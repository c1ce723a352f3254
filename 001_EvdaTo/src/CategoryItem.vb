' Represents a service category as an ID and name pair in the IServiceHistory contract. The
' key-value constructor and toKeyValuePair use the same order, so a pair round-trips unchanged.
' Equality is by runtime type and ID, with DetailEquals comparing JSON text, while PopulateData
' and IsValid have nothing to load or check.
#Region "Imports"


#End Region

<Serializable()> _
Public Class CategoryItem
   Implements IServiceHistory

#Region " Public Properties "
   Public Property CategoryID() As String
   Public Property Category() As String
#End Region

    Public Sub New()
        CategoryID = String.Empty
        Category = String.Empty
    End Sub

    Public Sub New(ByVal CategoryKeyValuePair As KeyValuePair(Of String, String))
        CategoryID = String.Empty
        Category = String.Empty
        CategoryID = CategoryKeyValuePair.Key
        Category = CategoryKeyValuePair.Value
    End Sub


#Region "IServiceHistory"
    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Category
        End Get
    End Property

    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        Return CategoryID
    End Function

    Public Sub SetServiceHistoryId(ByVal Id As String) Implements IServiceHistory.SetServiceHistoryId
        CategoryID = Id
    End Sub

    ''' <summary>
    ''' Two categories with the same ID are equal even when their names differ; DetailEquals is the
    ''' check that also compares names.
    ''' </summary>
    Public Overrides Function Equals(ByVal ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Me.GetType IsNot ServiceHistoryItem.GetType Then
            Return False
        End If

        Return ServiceHistoryItem.GetServiceHistoryId() = Me.GetServiceHistoryId
    End Function

    Public Function DetailEquals(ByVal ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        If ServiceHistoryItem Is Nothing OrElse Me.GetType IsNot ServiceHistoryItem.GetType Then
            Return False
        End If

        ' Any difference in the serialized text, such as a changed Category name, makes this
        ' False.
        Return JsonHelper.Serialize(ServiceHistoryItem) = JsonHelper.Serialize(Me)
    End Function

    ''' <summary>
    ''' Returns this same instance, since a category holds only its two strings and links to no
    ''' other records.
    ''' </summary>
    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function

    ''' <summary>
    ''' Always returns an empty string, so every category passes validation whatever IsPartner is.
    ''' </summary>
    Public Function IsValid(ByVal IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Dim Msg As String = String.Empty

        Return Msg.Trim()
    End Function

    Public Function Clone(ByVal IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        ' Copying is left to ServiceHistoryUtilities, with this type as the target.
        Return ServiceHistoryUtilities.CloneServiceHistory(Of CategoryItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        Return New KeyValuePair(Of String, String)(CategoryID, Category)
    End Function
#End Region

End Class
