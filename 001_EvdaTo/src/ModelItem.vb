' Represents a vehicle model as an IServiceHistory entry keyed by its numeric ModelId, with the
' parent MakeId held as a plain property. The constructors chain, so each instance gets a fresh
' GUID in _UniqueID, and none of them sets MakeId, which stays 0 unless assigned. Equals checks
' type and ModelId only, while DetailEquals compares the JSON text of both objects.
Imports System.Web.Script.Serialization

<Serializable()> _
Public Class ModelItem
    Implements IServiceHistory

#Region "Properties"
    Public Property MakeId As Integer = 0
    Public Property ModelId As Integer = 0
    Public Property Name As String = String.Empty
    ''' <summary>
    ''' Set once per instance by the parameterless constructor and readable only through UniqueID(),
    ''' so it differs even between models with the same ModelId.
    ''' </summary>
    Private _UniqueID As String

    Public Function UniqueID() As String
        Return _UniqueID
    End Function

#End Region


#Region "Constructors"
    Public Sub New()
        _UniqueID = Guid.NewGuid.ToString
    End Sub
    Public Sub New(ModelId As Integer)
        Me.New()
        Me.ModelId = ModelId
    End Sub
    Public Sub New(ModelId As Integer, Name As String)
        Me.New(ModelId)
        Me.Name = Name
    End Sub
#End Region

#Region "Interface Implementations"
    Public Function GetServiceHistoryId() As String Implements IServiceHistory.GetServiceHistoryId
        ' ModelId becomes its decimal text, so model 15 reports "15"; MakeId plays no part in the
        ' id.
        Return ModelId
    End Function

    Public Sub SetServiceHistoryId(Id As String) Implements IServiceHistory.SetServiceHistoryId
        ' Implicit String-to-Integer conversion: "15" sets ModelId to 15, and non-numeric text
        ' throws.
        ModelId = Id
    End Sub

    Public ReadOnly Property ServiceHistoryObjectType As ShopManagement.ServiceHistoryObjectType Implements IServiceHistory.ServiceHistoryObjectType
        Get
            Return ShopManagement.ServiceHistoryObjectType.Model
        End Get
    End Property

    ''' <summary>
    ''' Two models with equal ModelId are equal even if their MakeId or Name differ; the late-bound
    ''' GetServiceHistoryId call on the argument relies on the type check above.
    ''' </summary>
    Public Overrides Function Equals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.Equals
        If ServiceHistoryItem Is Nothing OrElse Me.GetType() IsNot ServiceHistoryItem.GetType() Then Return False
        Return ServiceHistoryItem.GetServiceHistoryId() = GetServiceHistoryId()
    End Function

    Public Function DetailEquals(ServiceHistoryItem As Object) As Boolean Implements IServiceHistory.DetailEquals
        ' Compares JsonHelper output for both objects, so a difference in any serialized member,
        ' such as MakeId, makes the result False.
        If ServiceHistoryItem Is Nothing OrElse Me.GetType() IsNot ServiceHistoryItem.GetType() Then Return False
        Dim json2 As String = JsonHelper.Serialize(ServiceHistoryItem)
        Dim json1 As String = JsonHelper.Serialize(Me)
        Return json1 = json2
    End Function

    Public Function PopulateData() As IServiceHistory Implements IServiceHistory.PopulateData
        Return Me
    End Function

    Public Function IsValid(IsPartner As Boolean) As String Implements IServiceHistory.IsValid
        Return String.Empty
    End Function

    Public Function Clone(IsPopulated As Boolean) As IServiceHistory Implements IServiceHistory.Clone
        Return ServiceHistoryUtilities.CloneServiceHistory(Of ModelItem)(Me, IsPopulated)
    End Function

    Public Function toKeyValuePair() As Generic.KeyValuePair(Of String, String) Implements IServiceHistory.toKeyValuePair
        ' The key is ModelId as text and the value is Name, so model 15 named "Sedan" gives the
        ' pair "15"/"Sedan".
        Return New Generic.KeyValuePair(Of String, String)(ModelId, Name)
    End Function
#End Region

End Class
